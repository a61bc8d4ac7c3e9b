' Reconciles product master data with reference data and deletes records chosen by caller-supplied
' filters, all through DAO on the Access files under dbLocation. Each method opens its database,
' works through the selected rows and closes the recordsets. It then increments
' BusInfo.LastPostingUID in pbs.mdb and, unless processingPBSPostLog is set, appends an FNX line
' naming the function and its arguments through updatePBSPostLog. Product edits stamp StartCycle
' and LastModified with PbsDate from the Info table. Each method returns "Success"; on an
' exception it logs it, closes what it opened and returns the message with a leading "!".
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    ''' <summary>
    ''' Walks the product entries in productDX. For each part found in Product, it either stamps the
    ''' part as unmatched or copies the reference barcode and AAPI code into it, according to the
    ''' flags in optionsDX.
    ''' </summary>
    Private Function updateProductMatchesFromReferenceDX(ByVal dbLocation As String, ByVal productDX As String, ByVal optionsDX As String) As String

        '(decided) - when the barcode/aapi has updated, the startcycle/lastmodified must also updated as it is going to be updated into PA
        '(decided) - if the PC match, then what about the rest of the product master record - the startcycle/lastmodified must also updated as it is going to be updated


        Dim pbsdb As Dao.Database = Nothing
        Try

            pbsdb = DBEngine.OpenDatabase(dbLocation + "\pbs.mdb")

            Dim infotbl As Dao.Recordset
            ' PbsDate from the first Info row is the stamp written to StartCycle and LastModified
            ' on every product this call changes.
            infotbl = pbsdb.OpenRecordset("Info")
            Dim proddbase As Dao.Recordset
            proddbase = pbsdb.OpenRecordset("ProdAlt")
            ' ProdAlt is sought on part and supplier code, and Product on part. Both are opened
            ' from table names, which gives the table-type recordsets Seek needs.
            proddbase.Index = "ProdSupp"

            Dim prodTbl As Dao.Recordset
            prodTbl = pbsdb.OpenRecordset("Product")
            prodTbl.Index = "Part"

            'Json Notation refers
            'Line Separator : chr(149)
            'Data Separator : chr(151)
            'Array Separator : chr(155)

            Dim startcycle As Date = infotbl.Fields("PbsDate").Value
            Dim lineSeparator As String = Chr(149)
            Dim DataSeparator As String = Chr(151)
            Dim ArraySeparator As String = Chr(155)

            'Obtain the options info
            Dim optionsInfo As String = optionsDX
            ' Both payloads are decoded by swapping "~~", "~_" and "~|" for the line, data and
            ' array separator characters before splitting on the array separator. Values are then
            ' read with PBS.getO by position and key.
            optionsInfo = optionsInfo.Replace("~~", lineSeparator).Replace("~_", DataSeparator).Replace("~|", ArraySeparator)
            Dim optionsInfoArr() As String = optionsInfo.Split(ArraySeparator)
            'Obtain the product info
            Dim productInfo As String = productDX
            productInfo = productInfo.Replace("~~", lineSeparator).Replace("~_", DataSeparator).Replace("~|", ArraySeparator)
            Dim productInfoArr() As String = productInfo.Split(ArraySeparator)

            'Obtain the options information
            Dim updateBarcode As Boolean = Val(PBS.getO(optionsInfoArr, 1, "UpdateBarcode"))
            Dim updateBarcodeIfBlank As Boolean = Val(PBS.getO(optionsInfoArr, 1, "UpdateBarcodeIfBlank"))
            Dim updateAAPI As Boolean = Val(PBS.getO(optionsInfoArr, 1, "UpdateAAPI"))
            Dim updateAAPIIfBlank As Boolean = Val(PBS.getO(optionsInfoArr, 1, "UpdateAAPIIfBlank"))
            Dim updateOEM As Boolean = Val(PBS.getO(optionsInfoArr, 1, "UpdateOEM"))

            Dim customFieldMatchFld As String = xTrim(PBS.getO(optionsInfoArr, 1, "CustomFieldMatchFld"))
            Dim customFieldMatchValue As String = xTrim(PBS.getO(optionsInfoArr, 1, "CustomFieldMatchValue"))
            Dim doCustomFieldMatchUpdate As Boolean = False
            ' Each custom-field update runs only when both its field name and its value are
            ' non-empty.
            If customFieldMatchFld > "" And customFieldMatchValue > "" Then
                doCustomFieldMatchUpdate = True
            End If
            Dim customFieldUnMatchFld As String = xTrim(PBS.getO(optionsInfoArr, 1, "CustomFieldUnMatchFld"))
            Dim customFieldUnMatchValue As String = xTrim(PBS.getO(optionsInfoArr, 1, "CustomFieldUnMatchValue"))
            Dim doCustomFieldUnMatchUpdate As Boolean = False
            If customFieldUnMatchFld > "" And customFieldUnMatchValue > "" Then
                doCustomFieldUnMatchUpdate = True
            End If

            Dim refPart As String = ""
            Dim refbarcode As String = ""
            Dim refaapi As String = ""
            Dim status As String = ""

            ' Entries whose part is not in Product are skipped without any change.
            For a = 0 To productInfoArr.Length - 1

                refPart = PBS.getO(productInfoArr, a, "part")
                refbarcode = PBS.getO(productInfoArr, a, "refbarcode")
                refaapi = PBS.getO(productInfoArr, a, "refaapi")
                status = PBS.getO(productInfoArr, a, "status")

                Dim doBarcodeUpdate As Boolean

                prodTbl.Seek("=", refPart)
                If Not prodTbl.NoMatch Then
                    ' A status of 0, or a non-numeric one, marks an unmatched part; only the stamp
                    ' and the optional unmatched custom field are written.
                    If Val(status) = 0 Then
                        'This relates to a product master unmatched the product master record is only updated only if changeflag or customfield update is on
                        EditRec(prodTbl)
                        prodTbl.Fields("StartCycle").Value = startcycle
                        prodTbl.Fields("LastModified").Value = startcycle
                        If doCustomFieldUnMatchUpdate Then prodTbl.Fields(customFieldUnMatchFld).Value = customFieldUnMatchValue
                        UpdateRec(prodTbl)

                    Else
                        If updateBarcode Then
                            ' The barcode is considered only when isBarcode accepts the trimmed
                            ' reference value.
                            If isBarcode(xTrim(refbarcode)) Then
                                ' And binds tighter than Or, so this reads as "blank-only is off"
                                ' or "blank-only is on and the stored barcode is empty or already
                                ' equal". With blank-only on, a stored barcode 123 is kept when
                                ' the reference is 456.
                                doBarcodeUpdate = ((updateBarcodeIfBlank = False) Or (updateBarcodeIfBlank) And (xTrim(prodTbl.Fields("Barcode").Value) = "" Or xTrim(prodTbl.Fields("Barcode").Value) = refbarcode))
                                If doBarcodeUpdate Then
                                    EditRec(prodTbl)
                                    prodTbl.Fields("Barcode").Value = xTrim(refbarcode)
                                    prodTbl.Fields("StartCycle").Value = startcycle
                                    If doCustomFieldMatchUpdate Then prodTbl.Fields(customFieldMatchFld).Value = customFieldMatchValue
                                    prodTbl.Fields("LastModified").Value = startcycle
                                    UpdateRec(prodTbl)
                                End If
                            End If
                        End If

                        If updateAAPI Then
                            ' AAPI codes shorter than 3 characters after trimming are ignored.
                            If Len(xTrim(refaapi)) >= 3 Then

                                ' The AAPI code is the ProdAlt row with supplier code "#AAPI" for
                                ' this part.
                                proddbase.Seek("=", refPart, "#AAPI")
                                Dim doAAPIRecUpdate As Boolean = False
                                ' With blank-only off, the code is always written. With it on, the
                                ' code is written only when there is no row yet or the stored
                                ' SuppPart is empty or already equal.
                                If updateAAPIIfBlank = False Then
                                    doAAPIRecUpdate = True
                                ElseIf updateAAPIIfBlank Then
                                    If Not proddbase.NoMatch Then
                                        If (xTrim(proddbase.Fields("SuppPart").Value) = "" Or xTrim(proddbase.Fields("SuppPart").Value) = refaapi) Then
                                            doAAPIRecUpdate = True
                                        End If
                                    Else
                                        doAAPIRecUpdate = True
                                    End If
                                End If
                                If doAAPIRecUpdate Then
                                    ' An existing row is edited; otherwise a new row is added for
                                    ' the part with supplier code "#AAPI".
                                    If Not proddbase.NoMatch Then
                                        EditRec(proddbase)
                                    Else
                                        AddNewRec(proddbase)
                                        proddbase.Fields("SuppProd").Value = refPart
                                        proddbase.Fields("SuppCode").Value = "#AAPI"
                                    End If
                                    proddbase.Fields("SuppPart").Value = xTrim(refaapi)
                                    UpdateRec(proddbase)
                                    ' The product itself is stamped after the ProdAlt write, so a
                                    ' part changed by both the barcode and the AAPI steps is saved
                                    ' twice.
                                    EditRec(prodTbl)
                                    prodTbl.Fields("StartCycle").Value = startcycle
                                    If doCustomFieldMatchUpdate Then prodTbl.Fields(customFieldMatchFld).Value = customFieldMatchValue
                                    prodTbl.Fields("LastModified").Value = startcycle
                                    UpdateRec(prodTbl)
                                End If

                            End If
                        End If

                    End If

                End If

            Next

            prodTbl.Close()
            proddbase.Close()
            infotbl.Close()

            ' The counter is read back after incrementing so that the log line carries the new
            ' value; a null counter starts from 1.
            Dim lastPostingUID As Double = 0 'its to do with the status messages, ..
            Dim infoqry As Dao.Recordset
            infoqry = pbsdb.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(infoqry)
            infoqry.Fields("LastPostingUID").Value = Val(infoqry.Fields("LastPostingUID").Value & "") + 1
            lastPostingUID = infoqry.Fields("LastPostingUID").Value
            UpdateRec(infoqry)
            infoqry.Close()

            pbsdb.Close()

            If processingPBSPostLog = False Then
                Dim strPostingUID As String = RSet(Str(lastPostingUID), 10)
                Dim strPostingCode As String = LSet("FX", 10)
                ' The payloads are logged in the encoded form in which they were received.
                Dim optionString As String = "f=updateproductmatchesfromreferencedx&dblocation=" & dbLocation & "&productDX=" & productDX & "&optionsDX=" & optionsDX
                Dim postingString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & strPostingUID & " " & strPostingCode & " " & optionString.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, postingString)
            End If

            updateProductMatchesFromReferenceDX = "Success"

        Catch ex As Exception

            ' closeDB is called even if pbsdb was never opened.
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            closeDB(pbsdb)
            updateProductMatchesFromReferenceDX = "!" + ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Deletes every RefPart row in pbsref.mdb that matches filterSQL, in uid order, then records
    ''' the posting against pbs.mdb.
    ''' </summary>
    Private Function DeleteReferenceProducts(ByVal dbLocation As String, ByVal filterSQL As String) As String

        'This is very powerful routine
        'we execute the filter sql manually

        Dim pbsdb As Dao.Database = Nothing
        Dim pbsrefdb As Dao.Database = Nothing
        Try

            pbsdb = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            pbsrefdb = DBEngine.OpenDatabase(dbLocation & "\pbsref.mdb")

            ' filterSQL is decoded from its "^"/"`" escaping and placed after WHERE as it stands.
            filterSQL = filterSQL.Replace("^", "&").Replace("`", "<")
            Dim SQL As String = "Select * from RefPart where " & filterSQL & " order by uid"

            Dim tmpPartCount As Integer = 0
            Dim refPartTbl As Dao.Recordset
            refPartTbl = pbsrefdb.OpenRecordset(SQL)
            If refPartTbl.RecordCount > 0 Then

                refPartTbl.MoveFirst()
                Do While Not refPartTbl.EOF

                    tmpPartCount += 1
                    ' A failed DeleteRec stops the loop by throwing errorMessage; this method does
                    ' not restore rows deleted before that point.
                    If DeleteRec(refPartTbl) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    refPartTbl.MoveNext()
                Loop
            End If
            refPartTbl.Close()
            pbsrefdb.Close()

            Dim lastPostingUID As Double = 0
            Dim infoqry As Dao.Recordset
            infoqry = pbsdb.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(infoqry)
            infoqry.Fields("LastPostingUID").Value = Val(infoqry.Fields("LastPostingUID").Value & "") + 1
            lastPostingUID = infoqry.Fields("LastPostingUID").Value
            UpdateRec(infoqry)
            infoqry.Close()

            pbsdb.Close()

            If processingPBSPostLog = False Then
                Dim strPostingUID As String = RSet(Str(lastPostingUID), 10)
                Dim strPostingCode As String = LSet("FX", 10)
                Dim optionString As String = "f=deletereferenceproducts&dblocation=" & dbLocation & "&filtersql=" & filterSQL.Replace("&", "^")
                Dim postingString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & strPostingUID & " " & strPostingCode & " " & optionString.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, postingString)
            End If

            DeleteReferenceProducts = "Success"

        Catch ex As Exception

            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            closeDB(pbsrefdb)
            closeDB(pbsdb)
            DeleteReferenceProducts = "!" + ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Optionally copies the matching Product rows into RefPart in PbsRef.mdb, then deletes those
    ''' Product rows.
    ''' </summary>
    Private Function FileOrDeleteInactiveProducts(ByVal dbLocation As String, fileToRefFile As Boolean, ByVal filterSQL As String) As String

        'data deletion applies to pbs.mdb only (pbsref cannot be deleted), (in any case, we want to filter and process poeple's own logic here rather than processing at pbsref level - we dont want to worry about managing the link)
        'also maybe better to limit the data deletion to one record per routine rather than the whole list

        Dim pbsdb As Dao.Database = Nothing
        Try

            pbsdb = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            filterSQL = filterSQL.Replace("^", "&").Replace("`", "<")
            If fileToRefFile Then
                ' The copy runs before the deletion so that both steps see the same rows. It
                ' renames columns to the RefPart layout (Descr to Desc, Price1 to 6 to PriceA to
                ' F, LastCost to Cost, UnitQty to PackSize and so on). It also tags each row with
                ' SupplierCode "DEL" and stamps DateUpdated with today's date.
                Dim cmdSQL As String = "Insert INTO RefPart IN '" & dbLocation & "\PbsRef.mdb' SELECT Part, Descr as [Desc],GrpCode as [Group],SubGroup,BarCode,OEM"
                cmdSQL &= ",Price1 as PriceA,Price2 as PriceB,Price3 as PriceC,Price4 as PriceD,Price5 as PriceE,Price6 as PriceF,LastCost as Cost"
                cmdSQL &= ",PrefSupp as MfgCode,'DEL' as SupplierCode"
                cmdSQL &= ",PriceLvl as DiscCode,Brand,Markup,UnitQty as PackSize,format(now, 'dd/MMM/yyyy') as DateUpdated "
                cmdSQL &= " FROM Product where " & filterSQL & ""
                pbsdb.Execute(cmdSQL)
            End If

            ' The same filter then selects the Product rows, which are deleted one by one in uid
            ' order.
            Dim SQL As String = "Select * from Product where " & filterSQL & " order by uid"
            Dim tmpPartCount As Integer = 0
            Dim prodTbl As Dao.Recordset
            prodTbl = pbsdb.OpenRecordset(SQL)
            If prodTbl.RecordCount > 0 Then

                prodTbl.MoveFirst()
                Do While Not prodTbl.EOF

                    tmpPartCount += 1
                    If DeleteRec(prodTbl) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    prodTbl.MoveNext()
                Loop
            End If
            prodTbl.Close()
            pbsdb.Close()

            ' pbs.mdb is closed and reopened before the counter update.
            pbsdb = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            Dim lastPostingUID As Double = 0
            Dim infoqry As Dao.Recordset
            infoqry = pbsdb.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(infoqry)
            infoqry.Fields("LastPostingUID").Value = Val(infoqry.Fields("LastPostingUID").Value & "") + 1
            lastPostingUID = infoqry.Fields("LastPostingUID").Value
            UpdateRec(infoqry)
            infoqry.Close()

            pbsdb.Close()

            If processingPBSPostLog = False Then
                Dim strPostingUID As String = RSet(Str(lastPostingUID), 10)
                Dim strPostingCode As String = LSet("FX", 10)
                ' fileToRefFile is logged as its Boolean text, True or False.
                Dim optionString As String = "f=fileordeleteinactiveproducts&dblocation=" & dbLocation & "&fileToRefFile=" & fileToRefFile & "&filtersql=" & filterSQL.Replace("&", "^")
                Dim postingString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & strPostingUID & " " & strPostingCode & " " & optionString.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, postingString)
            End If

            FileOrDeleteInactiveProducts = "Success"

        Catch ex As Exception

            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            closeDB(pbsdb)
            FileOrDeleteInactiveProducts = "!" + ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Deletes the rows of tblName in dbName under dbLocation that match filterSQL. The table needs
    ''' a uid column because the select orders by it.
    ''' </summary>
    Private Function DeleteRecordsByFilter(ByVal dbLocation As String, ByVal dbName As String, ByVal tblName As String, ByVal filterSQL As String) As String

        'this is a safe general routine for deleting records (not intended for use with dependant data links)

        Dim db As Dao.Database = Nothing
        Try

            db = DBEngine.OpenDatabase(dbLocation & "\" & dbName)

            filterSQL = filterSQL.Replace("^", "&").Replace("`", "<")
            ' The table name and the decoded filter go into the SQL text as given.
            Dim SQL As String = "Select * from " & tblName & " where " & filterSQL & " order by uid"
            Dim tmpPartCount As Integer = 0
            Dim filterTbl As Dao.Recordset
            filterTbl = db.OpenRecordset(SQL)
            If filterTbl.RecordCount > 0 Then

                filterTbl.MoveFirst()
                Do While Not filterTbl.EOF

                    tmpPartCount += 1
                    If DeleteRec(filterTbl) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    filterTbl.MoveNext()
                Loop
            End If
            filterTbl.Close()
            db.Close()

            ' The counter is always kept in pbs.mdb, whichever database held the deleted rows.
            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            Dim lastPostingUID As Double = 0
            Dim infoqry As Dao.Recordset
            infoqry = db.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(infoqry)
            infoqry.Fields("LastPostingUID").Value = Val(infoqry.Fields("LastPostingUID").Value & "") + 1
            lastPostingUID = infoqry.Fields("LastPostingUID").Value
            UpdateRec(infoqry)
            infoqry.Close()

            db.Close()

            If processingPBSPostLog = False Then
                Dim strPostingUID As String = RSet(Str(lastPostingUID), 10)
                Dim strPostingCode As String = LSet("FX", 10)
                ' The filter is logged with "&" escaped back to "^".
                Dim optionString As String = "f=deleterecordsbyfilter&dblocation=" & dbLocation & "&dbname=" & dbName & "&tblname=" & tblName & "&filtersql=" & filterSQL.Replace("&", "^")
                Dim postingString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & strPostingUID & " " & strPostingCode & " " & optionString.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, postingString)
            End If

            DeleteRecordsByFilter = "Success"

        Catch ex As Exception

            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            closeDB(db)
            DeleteRecordsByFilter = "!" + ex.Message

        End Try

    End Function

End Class
