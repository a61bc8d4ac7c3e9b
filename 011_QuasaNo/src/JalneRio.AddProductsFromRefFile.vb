' Adds stock items to PBS.Mdb from the RefPart table in PbsRef.mdb, taking a comma-separated list
' of reference IDs. Each ID is looked up by UID. When its part is not yet in Product, a new
' Product row is built from the reference fields. A found reference also updates the "#AAPI" row
' in ProdAlt and, for newly created parts, adds a compressed-part alias. The result is a
' "~|"-joined set of "~_"-joined rows: a header row, then one row per input entry. After that the
' BusInfo posting counter is raised, a post-log line is written unless the post log is being
' replayed, and any failure is returned as a "!"-prefixed message.
Imports System.Xml

Partial Public Class JalneRio

    Friend Function AddProductsFromRefFile(ByVal refSKUs As String, ByVal DBLocation As String) As String

        ' A leading "!" marks an error, and the lock status is passed back unchanged.
        Dim chk As String = getLockStatus(DBLocation, "READ", "")
        If Mid(chk, 1, 1) = "!" Then Return chk

        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim dbRef As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' "./Shop1" becomes BaseDirectory & "Shop1", and any forward slashes become
            ' backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash is treated as dotted: "c.pbsvb" becomes "c\pbsvb",
            ' while "pbsvb" with no dot becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' PBS.Mdb is opened for writing, and PbsRef.mdb is opened read-only through the third
            ' argument.
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            dbRef = DBEngine.OpenDatabase(DBLocation & "\PbsRef.mdb", False, True, ";pwd=" & dbPwd)

            Dim altRS As Microsoft.Office.Interop.Access.Dao.Recordset
            altRS = db.OpenRecordset("ProdAlt")
            ' Seek needs an index set on these table recordsets.
            altRS.Index = "ProdSupp"

            Dim infoRS As Microsoft.Office.Interop.Access.Dao.Recordset
            infoRS = db.OpenRecordset("Info")

            Dim prodRS As Microsoft.Office.Interop.Access.Dao.Recordset
            prodRS = db.OpenRecordset("Product")
            prodRS.Index = "Part"

            Dim refRS As Microsoft.Office.Interop.Access.Dao.Recordset
            refRS = dbRef.OpenRecordset("RefPart")
            refRS.Index = "UID"

            Dim ActionDate As Date
            ' CreateDate and LastModified are stamped with this stored date, not the clock.
            ActionDate = infoRS.Fields("PbsDate").Value

            Dim d As Integer
            ' Splitting an empty string still yields one entry, so d is at least 1.
            d = refSKUs.Split(",").Count()

            Dim resultXML As String = ""

            Dim rowXML() As String  'this holds the row xml 
            ' ReDim gives d+1 slots: slot 0 is the header and slots 1 to d are the rows.
            ReDim rowXML(d)
            Dim valueXML(4) As String 'this holds the column (value) xml for this row
            ' The header's first column is the row count, followed by the column names.
            valueXML(0) = Trim(Str(d))
            valueXML(1) = "refuid"
            valueXML(2) = "part"
            valueXML(3) = "partuid"
            rowXML(0) = String.Join("~_", valueXML)

            Dim ID As Integer = 0
            Dim value As String = ""
            Dim compressedPart As String = ""
            Dim ch As String = ""
            Dim skusToAdd() As String = refSKUs.Split(",")
            For lineNo = 0 To skusToAdd.Count - 1
                valueXML(0) = lineNo + 1  'line no
                valueXML(1) = ""
                valueXML(2) = ""
                valueXML(3) = ""
                compressedPart = ""
                ID = xVal(skusToAdd(lineNo))
                ' An entry that does not come out above zero leaves its row slot as Nothing, and
                ' String.Join turns that into an empty row.
                If ID > 0 Then
                    valueXML(1) = ID
                    refRS.Seek("=", ID)
                    If refRS.NoMatch = False Then

                        value = xTrim(refRS.Fields("Part").Value)
                        ' The Product table is searched by the reference part text.
                        prodRS.Seek("=", value)
                        If prodRS.NoMatch = False Then
                            valueXML(2) = xTrim(prodRS.Fields("Part").Value)
                            valueXML(3) = xVal(prodRS.Fields("UID").Value)
                        Else

                            ' compressedPart is built only for a part that is new. It stays "" for
                            ' an existing product, so the alias step below runs only for new
                            ' parts.
                            ch = ""
                            compressedPart = ""
                            For i = 1 To Len(value)
                                ch = UCase(Mid(value, i, 1))
                                ' Only uppercase characters from "0" to "Z" are kept, so "ab-12/3"
                                ' becomes "AB123".
                                If ch >= "0" And ch <= "Z" Then compressedPart = compressedPart & ch
                            Next
                            ' A failed AddNew throws and comes back to the caller as a "!"
                            ' message.
                            If AddNewRec(prodRS) = False Then Throw New Exception("Error-AddNew " & prodRS.Name & "-" & errorMessage)
                            ' Each text value is cut to the destination field's Size, so an
                            ' over-long value does not fail the update.
                            If value > "" Then prodRS.Fields("Part").Value = Mid(value, 1, prodRS.Fields("Part").Size)
                            If xTrim(refRS.Fields("Desc").Value) > "" Then prodRS.Fields("Descr").Value = Mid(xTrim(refRS.Fields("Desc").Value), 1, prodRS.Fields("Descr").Size)
                            If xTrim(refRS.Fields("Barcode").Value) > "" Then prodRS.Fields("Barcode").Value = Mid(xTrim(refRS.Fields("Barcode").Value), 1, prodRS.Fields("Barcode").Size)
                            If xTrim(refRS.Fields("OEM").Value) > "" Then prodRS.Fields("OEM").Value = Mid(xTrim(refRS.Fields("OEM").Value), 1, prodRS.Fields("OEM").Size)
                            If xTrim(refRS.Fields("Brand").Value) > "" Then prodRS.Fields("Brand").Value = Mid(xTrim(refRS.Fields("Brand").Value), 1, prodRS.Fields("Brand").Size)
                            If xTrim(refRS.Fields("Packsize").Value) > "" Then prodRS.Fields("UnitQty").Value = Mid(xTrim(refRS.Fields("Packsize").Value), 1, prodRS.Fields("UnitQty").Size)
                            If xTrim(refRS.Fields("Group").Value) > "" Then prodRS.Fields("GrpCode").Value = Mid(xTrim(refRS.Fields("Group").Value), 1, prodRS.Fields("GrpCode").Size)
                            If xTrim(refRS.Fields("SubGroup").Value) > "" Then prodRS.Fields("SubGroup").Value = Mid(xTrim(refRS.Fields("SubGroup").Value), 1, prodRS.Fields("SubGroup").Size)
                            If xTrim(refRS.Fields("MfgCode").Value) > "" Then prodRS.Fields("PrefSupp").Value = Mid(xTrim(refRS.Fields("MfgCode").Value), 1, prodRS.Fields("PrefSupp").Size)

                            If xTrim(refRS.Fields("Markup").Value) > "" Then prodRS.Fields("Markup").Value = Mid(xTrim(refRS.Fields("Markup").Value), 1, prodRS.Fields("Markup").Size)
                            ' A positive reference cost seeds the current, last and average cost
                            ' alike.
                            If xVal(refRS.Fields("Cost").Value) > 0.0 Then prodRS.Fields("CurrCost").Value = xVal(refRS.Fields("Cost").Value) : prodRS.Fields("LastCost").Value = xVal(refRS.Fields("Cost").Value) : prodRS.Fields("AveCost").Value = xVal(refRS.Fields("Cost").Value)

                            If xVal(refRS.Fields("PriceA").Value) > 0.0 Then prodRS.Fields("Price1").Value = xVal(refRS.Fields("PriceA").Value)
                            If xVal(refRS.Fields("PriceB").Value) > 0.0 Then prodRS.Fields("Price2").Value = xVal(refRS.Fields("PriceB").Value)
                            If xVal(refRS.Fields("PriceC").Value) > 0.0 Then prodRS.Fields("Price3").Value = xVal(refRS.Fields("PriceC").Value)
                            If xVal(refRS.Fields("PriceD").Value) > 0.0 Then prodRS.Fields("Price4").Value = xVal(refRS.Fields("PriceD").Value)
                            If xVal(refRS.Fields("PriceE").Value) > 0.0 Then prodRS.Fields("Price5").Value = xVal(refRS.Fields("PriceE").Value)
                            If xVal(refRS.Fields("PriceF").Value) > 0.0 Then prodRS.Fields("Price6").Value = xVal(refRS.Fields("PriceF").Value)
                            prodRS.Fields("TaxCode").Value = "G"
                            prodRS.Fields("CreateDate").Value = ActionDate
                            prodRS.Fields("LastModified").Value = ActionDate
                            prodRS.Fields("Codefield").Value = "REF+"
                            If compressedPart > "" Then prodRS.Fields("CompressedPart").Value = compressedPart
                            ' The new row's Part and UID are read into the result row before the
                            ' update is saved.
                            valueXML(2) = xTrim(prodRS.Fields("Part").Value)
                            valueXML(3) = xVal(prodRS.Fields("UID").Value)
                            UpdateRec(prodRS)

                        End If

                        'prod/supp

                        If Len(Trim(refRS.Fields("AAPI").Value & "")) >= 3 Then

                            ' The index is reset on every pass because the alias step below
                            ' switches it to ProdPart.
                            altRS.Index = "ProdSupp"
                            ' The key is the reference part plus "#AAPI", so a repeat run edits
                            ' the existing row instead of adding a duplicate.
                            altRS.Seek("=", value, "#AAPI")
                            If altRS.NoMatch = False Then
                                EditRec(altRS)
                            Else
                                AddNewRec(altRS)
                                altRS.Fields("SuppProd").Value = value
                                altRS.Fields("SuppCode").Value = "#AAPI"
                            End If
                            altRS.Fields("SuppPart").Value = xTrim(refRS.Fields("AAPI").Value)
                            UpdateRec(altRS)
                        End If


                        ' An alias that equals the part itself is not stored.
                        If compressedPart > "" And compressedPart <> value Then


                            altRS.Index = "ProdPart"
                            altRS.Seek("=", value, compressedPart)
                            ' The alias is only ever added, never edited.
                            If altRS.NoMatch Then
                                AddNewRec(altRS)
                                altRS.Fields("SuppProd").Value = value
                                altRS.Fields("SuppPart").Value = compressedPart
                                altRS.Fields("SuppCode").Value = "#"
                                UpdateRec(altRS)
                            End If
                        End If

                    Else
                        ' An ID that is missing from the reference table still gets a row, marked
                        ' "XXX" in every column.
                        valueXML(1) = "XXX"
                        valueXML(2) = "XXX"
                        valueXML(3) = "XXX"
                    End If
                    ' The row index is offset by one because slot 0 holds the header.
                    rowXML(lineNo + 1) = String.Join("~_", valueXML) 'join all the value columns to a CSV row
                End If
            Next

            ' For example, "2~_refuid~_part~_partuid~|1~_55~_ABC~_901~|2~_XXX~_XXX~_XXX".
            resultXML = String.Join("~|", rowXML) 'join all the rows to a CSV string

            ' The reference database is closed here, while PBS.Mdb stays open for the posting
            ' counter.
            closeRS(refRS)
            closeRS(prodRS)
            closeRS(altRS)
            closeRS(infoRS)
            closeDB(dbRef)

            Dim actionNo As Double = 0

            Dim BusInfoRS As Microsoft.Office.Interop.Access.Dao.Recordset
            BusInfoRS = db.OpenRecordset("Select LastPostingUID from BusInfo")

            EditRec(BusInfoRS)
            ' The counter rises once per call, even when nothing was added. A null value reads as
            ' 0.
            BusInfoRS.Fields("LastPostingUID").Value = Val(BusInfoRS.Fields("LastPostingUID").Value & "") + 1
            actionNo = BusInfoRS.Fields("LastPostingUID").Value
            UpdateRec(BusInfoRS)
            closeRS(BusInfoRS)
            closeDB(db)

            If processingPBSPostLog = False Then
                ' These are fixed-width fields: counter 42 becomes 7 spaces plus " 42", and "FX"
                ' is followed by 8 spaces.
                Dim actionNoStr As String = RSet(Str(actionNo), 10)
                Dim actionType As String = LSet("FX", 10)


                ' DBLocation here is the resolved path, not the value the caller passed in.
                Dim msg As String = "f=addproductsfromreffile&refSKUs=" & refSKUs & "&dblocation=" & DBLocation
                ' Removing CR and LF keeps each log entry on one line.
                Dim pbspostlogentry As String = Now.ToString("dd/MM/yyyy HH:mm") & _
                                " FNX " & actionNoStr & " " & actionType & " " & msg.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, pbspostlogentry)

            End If

            Return resultXML

        Catch ex As Exception
            ' The logged message includes refSKUs, so the failing input can be traced.
            PBS.LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & refSKUs)
            closeDB(dbRef)
            closeDB(db)
            Return "!" & ex.Message
        End Try

    End Function

End Class
