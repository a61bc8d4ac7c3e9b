' Matches each part in a delimited list to a record in a reference parts database, using DAO to
' open the main database pbs.mdb and the reference database pbsref.mdb from one folder. For each
' part it reads the product's barcode, brand and cost from the main database. It then tries up to
' six lookups in order: AAPI code, barcode with brand, barcode alone, part with brand, part within
' a cost spread, and part alone. The first lookup that succeeds fills one output row with a status
' tag saying which rule matched. Rows are returned as one delimited string, and any exception is
' logged and returned as text prefixed with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.IO.Compression
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class JalneRio


    ''' <summary>
    ''' dbLocation is the folder that holds both .mdb files. The result is a header row whose first
    ''' field is the part count, followed by one row per part. Rows are joined by "~|" and fields by
    ''' "~_".
    ''' </summary>
    Private Function getProductMatchesFromReferenceDX(ByVal dbLocation As String, ByVal PartList As String, ByVal optionsDX As String) As String
        ' Both databases are declared outside the Try so the Catch block can close whichever ones
        ' were opened.
        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim dbref As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim rs, rsinfo, rsdb, rsref As Microsoft.Office.Interop.Access.Dao.Recordset

            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            dbref = DBEngine.OpenDatabase(dbLocation & "\pbsref.mdb", False, False, ";pwd=" & dbPwd)

            ' The incoming list carries "^" and "`" where parts contain "&" and "<". They are
            ' restored before any seek so the part text matches the stored keys.
            PartList = PartList.Replace("^", "&")
            PartList = PartList.Replace("`", "<")
            rsinfo = db.OpenRecordset("Info")
            rs = db.OpenRecordset("ProdAlt")
            ' ProdSupp is a two-key index, which lets the AAPI lookup below seek by part plus the
            ' supplier code "#AAPI".
            rs.Index = "ProdSupp"
            rsref = dbref.OpenRecordset("refpart")
            rsref.Index = "MfgPart"
            rsdb = db.OpenRecordset("Product")
            rsdb.Index = "Part"
            Dim obarc, opipe, otild As String
            ' The two-character delimiters are mapped to single characters so that String.Split
            ' can cut on one Char.
            otild = Chr(149)
            obarc = Chr(151)
            opipe = Chr(155)

            PartList = PartList.Replace("~_", obarc)
            Dim optionList As String = optionsDX
            ' "~~" is replaced first, so "~~|" becomes the tilde marker followed by a literal "|"
            ' instead of "~" followed by a pipe delimiter.
            optionList = optionList.Replace("~~", otild)
            optionList = optionList.Replace("~_", obarc)
            optionList = optionList.Replace("~|", opipe)
            Dim options As String() = optionList.Split(CChar(opipe))
            ' Val returns 0 for a missing or non-numeric option, and 0 turns off the cost-spread
            ' match (status 5).
            Dim altPriceSpread As Double = Val(PBS.getO(options, 1, "UpdatePartCostWithin"))
            ' ReDim bList(asize) gives asize+1 slots: slot 0 holds the header and slots 1..asize
            ' hold one row per part.
            Dim asize As Integer = PartList.Split(CChar(obarc)).Count
            Dim output As String = ""
            Dim bList As String() = Nothing
            ReDim bList(asize)
            ' New String(13) has 14 elements, but only 0..12 are assigned. Element 13 stays
            ' Nothing, which String.Join writes as an empty trailing field on every row.
            Dim fields As String() = New String(13) {}
            ' Str puts a leading space before positive numbers, so Trim is needed to get a bare
            ' count.
            fields(0) = Trim(Str(asize))
            fields(1) = "status"
            fields(2) = "part"
            fields(3) = "altpart"
            fields(4) = "altbcode"
            fields(5) = "refuid"
            fields(6) = "refpart"
            fields(7) = "refdescr"
            fields(8) = "refbarcode"
            fields(9) = "refbrand"
            fields(10) = "refprice1"
            fields(11) = "refaapi"
            fields(12) = "altaapi"
            bList(0) = String.Join("~_", fields)

            Dim productList, catPart As String
            catPart = ""
            productList = ""

            Dim aList As String() = PartList.Split(CChar(obarc))
            Dim partDelimted As String = ""

            Dim thisPart, barcode, brand, altpart, altbcode, altDescr, altBarcode, refAAPI As String
            Dim refPart, refBrand, altUID, altPrice, oAAPI As String
            Dim refCost As Double


            ' rsref2 holds the ad-hoc SQL queries. Each one is opened and closed inside its own
            ' step.
            Dim rsref2 As Microsoft.Office.Interop.Access.Dao.Recordset
            For j As Integer = 0 To aList.Count - 1 'For each part 
                ''clear/reset values
                For fi As Integer = 0 To fields.Length - 1
                    fields(fi) = ""
                Next
                partDelimted = ""
                altUID = ""
                refPart = ""
                altDescr = ""
                altBarcode = ""
                refBrand = ""
                altPrice = ""
                oAAPI = ""
                altpart = ""
                altbcode = ""
                refAAPI = ""
                thisPart = ""
                barcode = ""
                brand = ""
                refCost = 0


                thisPart = aList(j)
                ' An empty entry, such as the gap in "A~_~_B", skips every lookup and produces an
                ' "X:None" row.
                If thisPart > "" Then 'get info from product and altprod files
                    ' If the part is not in Product, the whole match chain is skipped and the row
                    ' is "X:None".
                    rsdb.Seek("=", thisPart)
                    If rsdb.NoMatch = False Then
                        barcode = xTrim(rsdb.Fields("Barcode").Value)
                        brand = xTrim(rsdb.Fields("Brand").Value)
                        ' The cost falls back from CurrCost to LastCost to AveCost, so the first
                        ' non-zero value wins.
                        refCost = xVal(rsdb.Fields("CurrCost").Value)
                        If refCost = 0 Then refCost = xVal(rsdb.Fields("LastCost").Value)
                        If refCost = 0 Then refCost = xVal(rsdb.Fields("AveCost").Value)

                        ' catPart is tried as a second key in the part-based lookups, but only
                        ' when it differs from thisPart.
                        catPart = PBS.getCompressedPart(thisPart)

                        'rs "ProdSupp" index for AAPI
                        rs.Index = "ProdSupp"
                        ' The ProdAlt row for supplier "#AAPI" holds this part's AAPI code in
                        ' SuppPart. This is the highest-priority route to a reference record.
                        rs.Seek("=", thisPart, "#AAPI")
                        If rs.NoMatch = False Then refAAPI = xTrim(rs.Fields("SuppPart").Value)

                        If refAAPI > "" Then 'use refAAPI info
                            rsref.Index = "AAPI"
                            rsref.Seek("=", refAAPI)
                            If rsref.NoMatch = False Then
                                refPart = xTrim(rsref.Fields("Part").Value)
                                altDescr = xTrim(rsref.Fields("Desc").Value)
                                altUID = xVal(rsref.Fields("UID").Value)
                                altPrice = xVal(rsref.Fields("PriceA").Value)
                                altBarcode = xTrim(rsref.Fields("Barcode").Value)
                                refBrand = xTrim(rsref.Fields("Brand").Value)
                                oAAPI = xTrim(rsref.Fields("AAPI").Value)

                                partDelimted = "1:AAPI"
                            End If
                        End If


                        ' Each later rule runs only while partDelimted is still empty. The number
                        ' in each status tag is its priority, from 1 down to 6.
                        If partDelimted = "" Then 'if there is no refAAPI part found by AAPI value then keep looking
                            If barcode > "" Then
                                rsref.Index = "Barcode"
                                rsref.Seek("=", barcode)
                                If rsref.NoMatch = False Then
                                    If brand > "" Then
                                        ' Single quotes are doubled so that barcode and brand can
                                        ' be embedded safely as Jet SQL string literals.
                                        Dim srefsql = "Select UID,Part,Barcode,[Desc],PriceA,Brand,AAPI from Refpart where Barcode ='" & barcode.Replace("'", "''") & "' and brand = '" & brand.Replace("'", "''") & "'"
                                        rsref2 = dbref.OpenRecordset(srefsql)
                                        ' On a freshly opened DAO recordset, RecordCount is
                                        ' non-zero when at least one row exists, so this test is
                                        ' enough to decide whether to read the first row.
                                        If rsref2.RecordCount > 0 Then
                                            rsref2.MoveFirst()
                                            refPart = xTrim(rsref2.Fields("Part").Value)
                                            altDescr = xTrim(rsref2.Fields("Desc").Value)
                                            altUID = xVal(rsref2.Fields("UID").Value)
                                            altPrice = xVal(rsref2.Fields("PriceA").Value)
                                            altBarcode = xTrim(rsref2.Fields("Barcode").Value)
                                            refBrand = xTrim(rsref2.Fields("Brand").Value)
                                            oAAPI = xTrim(rsref2.Fields("AAPI").Value)
                                            partDelimted = "2:BarcodeBrand"
                                        End If
                                        rsref2.Close()
                                    End If
                                    ' Status 3 runs when there is no brand or no row with both
                                    ' barcode and brand. It uses the record already positioned by
                                    ' the Barcode index seek.
                                    If partDelimted = "" Then
                                        refPart = xTrim(rsref.Fields("Part").Value)
                                        altDescr = xTrim(rsref.Fields("Desc").Value)
                                        altUID = xVal(rsref.Fields("UID").Value)
                                        altPrice = xVal(rsref.Fields("PriceA").Value)
                                        altBarcode = xTrim(rsref.Fields("Barcode").Value)
                                        refBrand = xTrim(rsref.Fields("Brand").Value)
                                        oAAPI = xTrim(rsref.Fields("AAPI").Value)
                                        partDelimted = "3:Barcode"
                                    End If
                                End If
                            End If
                        End If

                        If partDelimted = "" Then
                            If brand > "" Then
                                rsref.Index = "PartBrand"
                                rsref.Seek("=", thisPart, brand)
                                ' The retry with catPart is skipped when it equals thisPart,
                                ' because that seek would only repeat the first one.
                                If rsref.NoMatch = True And catPart <> thisPart Then
                                    rsref.Seek("=", catPart, brand)
                                End If
                                If rsref.NoMatch = False Then
                                    refPart = xTrim(rsref.Fields("Part").Value)
                                    altDescr = xTrim(rsref.Fields("Desc").Value)
                                    altUID = xVal(rsref.Fields("UID").Value)
                                    altPrice = xVal(rsref.Fields("PriceA").Value)
                                    altBarcode = xTrim(rsref.Fields("Barcode").Value)
                                    refBrand = xTrim(rsref.Fields("Brand").Value)
                                    oAAPI = xTrim(rsref.Fields("AAPI").Value)
                                    partDelimted = "4:PartBrand"
                                End If
                            End If
                        End If

                        ' This rule needs a known cost and a positive spread option. Otherwise it
                        ' falls straight through to the plain part match.
                        If partDelimted = "" And refCost > 0 And altPriceSpread > 0 Then
                            rsref.Index = "Part"
                            Dim seekPart As String = thisPart
                            rsref.Seek("=", seekPart)
                            If rsref.NoMatch = True And catPart <> seekPart Then
                                seekPart = catPart
                                rsref.Seek("=", seekPart)
                            End If
                            If rsref.NoMatch = False Then
                                Dim srefsql = "Select UID,Part,Barcode,[Desc],PriceA,Cost,Brand,AAPI from Refpart where Part ='" & seekPart.Replace("'", "''") & "'"
                                ' The filter keeps rows whose cost differs from refCost by at most
                                ' altPriceSpread percent of their mean. For example, Cost 90 and
                                ' refCost 110 give |90-110| / 100 * 100 = 20, so the row passes
                                ' when the spread is 20 or more. Str always writes a period as the
                                ' decimal point, so the SQL is the same in every locale.
                                srefsql = srefsql & " and abs((val(Cost &'')- " & Str(refCost) & ") / ((Cost+ " & Str(refCost) & ")/2) * 100) <= " & Str(altPriceSpread)
                                rsref2 = dbref.OpenRecordset(srefsql)
                                If rsref2.RecordCount > 0 Then
                                    rsref2.MoveFirst()
                                    refPart = xTrim(rsref2.Fields("Part").Value)
                                    altDescr = xTrim(rsref2.Fields("Desc").Value)
                                    altUID = xVal(rsref2.Fields("UID").Value)
                                    altPrice = xVal(rsref2.Fields("PriceA").Value)
                                    altBarcode = xTrim(rsref2.Fields("Barcode").Value)
                                    refBrand = xTrim(rsref2.Fields("Brand").Value)
                                    oAAPI = xTrim(rsref2.Fields("AAPI").Value)
                                    partDelimted = "5:PartCost"
                                End If
                                rsref2.Close()
                            End If
                        End If

                        ' This is the last resort: the first reference record for the part, or for
                        ' catPart, with no check on brand or cost.
                        If partDelimted = "" Then
                            rsref.Index = "Part"
                            Dim seekPart As String = thisPart
                            rsref.Seek("=", seekPart)
                            If rsref.NoMatch = True And catPart <> seekPart Then
                                seekPart = catPart
                                rsref.Seek("=", seekPart)
                            End If
                            If rsref.NoMatch = False Then
                                refPart = xTrim(rsref.Fields("Part").Value)
                                altDescr = xTrim(rsref.Fields("Desc").Value)
                                altUID = xVal(rsref.Fields("UID").Value)
                                altPrice = xVal(rsref.Fields("PriceA").Value)
                                altBarcode = xTrim(rsref.Fields("Barcode").Value)
                                refBrand = xTrim(rsref.Fields("Brand").Value)
                                oAAPI = xTrim(rsref.Fields("AAPI").Value)
                                partDelimted = "6:Part"
                            End If
                        End If
                    End If
                End If
                If partDelimted = "" Then
                    partDelimted = "X:None"
                End If

                ' The row number is 1-based, matching the row's slot in bList.
                fields(0) = j + 1
                fields(1) = partDelimted
                fields(2) = thisPart
                fields(3) = altpart
                fields(4) = altbcode
                fields(5) = altUID
                fields(6) = refPart
                fields(7) = altDescr
                fields(8) = altBarcode
                fields(9) = refBrand
                fields(10) = altPrice
                fields(11) = oAAPI
                ' refAAPI is the code found in ProdAlt. oAAPI is the AAPI stored on the matched
                ' reference record, so the two can differ when the match came from a rule other
                ' than AAPI.
                fields(12) = refAAPI
                bList(j + 1) = String.Join("~_", fields)

            Next
            ' For example, two parts give three records, header plus two rows, joined by "~|".
            output = String.Join("~|", bList)
            ' Recordsets are closed before the databases they came from.
            rsdb.Close()
            rs.Close()
            rsref.Close()
            rsinfo.Close()
            dbref.Close()
            db.Close()

            getProductMatchesFromReferenceDX = output
        Catch e As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, e.Message)
            ' Closing a database also closes the recordsets opened from it.
            closeDB(dbref)
            closeDB(db)
            ' The leading "!" lets callers tell an error message apart from a normal result, which
            ' always starts with the header's count field.
            getProductMatchesFromReferenceDX = "!" & e.Message
        End Try
    End Function

End Class
