' These pricing routines take a delimited data string (DX), turn it into a DataTable with
' CreateDataTableFromDX, fill or work out prices row by row, and send the table back as a DX
' string through CreateDXFromDataTable. GetRefProductPADX opens an Access reference database
' through DAO. For each input row it looks up a RefPart record, copies its reference fields into
' the row, and can add a customer price from CustomerPricing and warehouse stock from WHStock.
' GetProductPricingDX only adds a customer price to each row. Both pricing methods report failure
' as a string that starts with "!". getCountSQL turns a select statement into a count query.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Math
Imports System.IO.FileSystemWatcher
Imports System.net.Mail
Imports System.Web
Imports Microsoft.Reporting.WebForms
Imports System.Reflection

Partial Public Class JalneRio

#Region " Pricing "

    ''' <summary>
    ''' Returns the enriched rows as a DX string, or "!" plus at most 100 characters of an error
    ''' message. A maxPA above zero caps the last row index handled, so maxPA = 5 on a 20-row input
    ''' handles rows 0 to 5.
    ''' </summary>
    Friend Function GetRefProductPADX(ByVal dxPA As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal CustCode As String = "", Optional ByVal maxPA As Integer = 0) As String
        ' This method gets the product info from the Pricing.asp page
        ' with references inserted by PeachData
        If CustCode > "" Then CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        ' These are declared before the Try so that the Catch can close whatever was opened;
        ' closeRS and closeDB are handed Nothing for any that never opened.
        Dim dbsv As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rsWH As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim rsDB As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            Dim strStatus As String
            ' The lock check runs with DBLocation as it arrived, before "^" and "`" are turned
            ' back into "&" and "<". Any reply starting with "!" is passed back to the caller
            ' unchanged.
            strStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(strStatus, 1, 1) = "!" Then
                Return strStatus
            End If

            dxPA = dxPA.Replace("^", "&").Replace("`", "<")
            DBLocation = DBLocation.Replace("^", "&").Replace("`", "<")
            db = db.Replace("^", "&").Replace("`", "<")

            Dim dataSet As New DataTable
            ' RefUID is added as a Double because a match writes it at the UID step. RefPrice,
            ' Price, InStkQty, Available, Category and SubCategory are not added, so the input
            ' must already have them, or the first matched row throws and the Catch returns the
            ' "!" message.
            dataSet = CreateDataTableFromDX(dxPA)
            If dataSet.Columns.Contains("RefUID") = False Then dataSet.Columns.Add("RefUID", Type.GetType("System.Double"))

            Dim AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory()
            ' A path starting "./" is taken relative to the application base directory, with "/"
            ' turned into "\". For example, a base of "C:\site\" and "./data/ref" give
            ' "C:\site\data\ref".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppPath & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For counter As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, counter, 1) = "/" Then
                        Mid(DBLocation, counter, 1) = "\"
                    End If
                Next
            End If

            ' The database is opened non-exclusive (False) and read-only (True), using the dbPwd
            ' password.
            dbsv = DBEngine.OpenDatabase(DBLocation & "\" & db, False, True, ";pwd=" & dbPwd)

            Dim custPrice As New CustomerPricing
            custPrice.dbLocation = DBLocation
            custPrice.CustCode = CustCode
            ' Customer prices are loaded only for a non-blank code.
            If Trim(CustCode) > "" Then
                custPrice.loadCustPrce()
            End If

            ' Check for WHStock existance
            Dim whstockExists As Boolean = False
            Dim intCounter As Integer
            Dim tableName As String
            ' WHStock is found by a case-insensitive match on the table name. Without it, no stock
            ' string is built and InStkQty stays empty.
            For intCounter = 0 To dbsv.TableDefs.Count - 1
                tableName = dbsv.TableDefs.Item(intCounter).Name
                If LCase(tableName) = "whstock" Then
                    whstockExists = True
                    Exit For
                End If
            Next

            If whstockExists = True Then
                rsWH = dbsv.OpenRecordset("WHStock")
                ' Seek works only on a table-type recordset with an index set. The SKU index is
                ' what the stock lookup further down seeks on.
                rsWH.Index = "SKU"
            Else
                rsWH = Nothing
            End If

            rsDB = dbsv.OpenRecordset("RefPart")
            Dim packAvailable As Boolean = False
            Dim fldPackUnit As Microsoft.Office.Interop.Access.Dao.Field
            ' PackUnit is read into UnitSale only when the RefPart table has this field.
            For Each fldPackUnit In rsDB.Fields
                If LCase(fldPackUnit.Name) = "packunit" Then
                    packAvailable = True
                    Exit For
                End If
            Next

            Dim aapiAvailable As Boolean = False
            Dim fldAAPI As Microsoft.Office.Interop.Access.Dao.Field
            ' When RefPart has an AAPI field, each input row is also read for an AAPI column, so
            ' the input must have that column too.
            For Each fldAAPI In rsDB.Fields
                If LCase(fldAAPI.Name) = "aapi" Then
                    aapiAvailable = True
                    Exit For
                End If
            Next

            Dim refUID As Double
            Dim refAAPI As String = ""

            '*** columns for saving price calculation
            Dim dtPrice As New DataTable
            dtPrice.Columns.Add("Part", Type.GetType("System.String"))
            dtPrice.Columns.Add("GrpCode", Type.GetType("System.String"))
            dtPrice.Columns.Add("SubGroup", Type.GetType("System.String"))
            dtPrice.Columns.Add("Price1", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Price2", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Price3", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Price4", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Price5", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Price6", Type.GetType("System.Double"))
            dtPrice.Columns.Add("CurrCost", Type.GetType("System.Double"))
            If dtPrice.Columns.Contains("Price") = False Then dtPrice.Columns.Add("Price", Type.GetType("System.Double"))
            dtPrice.Columns.Add("Brand", Type.GetType("System.String"))

            ' This one row is only a carrier for getPrice. It is never added to dtPrice and is
            ' overwritten for each matched record.
            Dim rowPrice As DataRow = dtPrice.NewRow

            '*** main loop
            Dim loopFinishCounter As Integer = dataSet.Rows.Count - 1
            ' With maxPA at 0, or at or above the last index, every row is handled.
            If maxPA > 0 And maxPA < loopFinishCounter Then loopFinishCounter = maxPA

            For rowCounter As Integer = 0 To loopFinishCounter
                Dim row As DataRow = dataSet.Rows(rowCounter)

                Dim refPart As String = Trim(row("Part"))
                Dim refSKU As String = Trim(row("SKU"))
                Dim refBarCode As String = Trim(row("BarCode"))
                Dim refBrand As String = Trim(row("Brand"))
                Dim refSupplier As String = Trim(row("Supplier"))
                If aapiAvailable = True Then
                    refAAPI = Trim(row("AAPI"))
                End If
                ' Keys are tried in a set order, each only while no UID has been found: AAPI (at
                ' least 3 characters), SKU on the OEM index (3), BarCode (10), and Part (2).
                refUID = 0

                If refUID = 0 Then
                    If aapiAvailable = True Then
                        If Len(refAAPI) >= 3 Then
                            rsDB.Index = "AAPI"
                            rsDB.Seek("=", refAAPI)
                            If rsDB.NoMatch = False Then
                                ' Val of the value joined with "" turns a Null or non-numeric UID
                                ' into 0, and 0 counts as no match, so the next key is tried.
                                refUID = Val(rsDB.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                If refUID = 0 Then
                    If Len(refSKU) >= 3 Then
                        rsDB.Index = "OEM"
                        rsDB.Seek("=", refSKU)
                        If rsDB.NoMatch = False Then
                            ' If the input brand has 3 or more characters, the first three letters
                            ' must match, ignoring case: "Bosch" matches "BOSCH-X". Seek finds
                            ' only the first record with the key, so a brand mismatch falls
                            ' through to the next key and does not look at later duplicates.
                            If Len(refBrand) >= 3 Then
                                If LCase(Mid(Trim(rsDB.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(refBrand), 1, 3)) Then
                                    refUID = Val(rsDB.Fields("UID").Value & "")
                                End If
                            Else
                                refUID = Val(rsDB.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                If refUID = 0 Then
                    If Len(refBarCode) >= 10 Then
                        rsDB.Index = "BarCode"
                        rsDB.Seek("=", refBarCode)
                        If rsDB.NoMatch = False Then
                            If Len(refBrand) >= 3 Then
                                If LCase(Mid(Trim(rsDB.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(refBrand), 1, 3)) Then
                                    refUID = Val(rsDB.Fields("UID").Value & "")
                                End If
                            Else
                                refUID = Val(rsDB.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                If refUID = 0 Then
                    If Len(refPart) >= 2 Then
                        rsDB.Index = "Part"
                        rsDB.Seek("=", refPart)
                        If rsDB.NoMatch = False Then
                            If Len(refBrand) >= 3 Then
                                If LCase(Mid(Trim(rsDB.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(refBrand), 1, 3)) Then
                                    refUID = Val(rsDB.Fields("UID").Value & "")
                                End If
                            Else
                                refUID = Val(rsDB.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                ' A seek on the UID index puts the recordset on the chosen record again, because
                ' later lookups, such as one rejected for brand, may have moved it.
                If refUID > 0 Then
                    rsDB.Index = "UID"
                    rsDB.Seek("=", refUID)
                    If rsDB.NoMatch = False Then

                        row("RefUID") = refUID
                        ' PriceA becomes RefPrice, and PriceB becomes the default Price, which a
                        ' customer price replaces further down.
                        row("RefPrice") = Val(rsDB.Fields("PriceA").Value & "")
                        row("Price") = Val(rsDB.Fields("PriceB").Value & "")

                        If dataSet.Columns.Contains("Cost") = True Then
                            row("Cost") = Val(rsDB.Fields("Cost").Value & "")
                        End If

                        ' InStkQty is cleared first so that a SKU with no WHStock record leaves it
                        ' empty.
                        row("InStkQty") = ""
                        row("Available") = Trim(rsDB.Fields("Status").Value & "")

                        row("Category") = Trim(rsDB.Fields("Category").Value & "")
                        row("SubCategory") = Trim(rsDB.Fields("SubCategory").Value & "")

                        ' PackSize is copied only if the input has that column. UnitSale also
                        ' needs the PackUnit field and a UnitSale column.
                        If dataSet.Columns.Contains("PackSize") = True Then
                            row("PackSize") = Trim(rsDB.Fields("PackSize").Value & "")
                            If packAvailable = True Then
                                If dataSet.Columns.Contains("UnitSale") = True Then
                                    row("UnitSale") = Trim(rsDB.Fields("PackUnit").Value & "")
                                End If
                            End If
                        End If

                        '***** calculate price *****
                        If CustCode > "" Then

                            Dim custCostPrice As Double = 0
                            rowPrice("Part") = Trim(rsDB.Fields("Part").Value & "")
                            rowPrice("GrpCode") = Trim(rsDB.Fields("Group").Value & "")
                            rowPrice("SubGroup") = Trim(rsDB.Fields("SubGroup").Value & "")
                            rowPrice("Price1") = Val(rsDB.Fields("PriceA").Value & "")
                            rowPrice("Price2") = Val(rsDB.Fields("PriceB").Value & "")
                            rowPrice("Price3") = Val(rsDB.Fields("PriceC").Value & "")
                            rowPrice("Price4") = Val(rsDB.Fields("PriceD").Value & "")
                            rowPrice("Price5") = Val(rsDB.Fields("PriceE").Value & "")
                            rowPrice("Price6") = Val(rsDB.Fields("PriceF").Value & "")
                            rowPrice("CurrCost") = Val(rsDB.Fields("Cost").Value & "")
                            rowPrice("Brand") = Trim(rsDB.Fields("Brand").Value & "")

                            ' If getPrice returns a string starting with "!", it is raised so the
                            ' Catch logs it and stops the whole call. Any other text goes through
                            ' Val, so a non-numeric price becomes 0.
                            Dim strPrice As String = Trim((custPrice.getPrice(rowPrice)) & "")
                            If Mid(strPrice, 1, 1) = "!" Then
                                Throw New Exception(strPrice)
                            End If
                            row("Price") = Val(strPrice)
                        End If

                        If whstockExists = True Then
                            ' The stock is found by the SKU of the matched RefPart record, not the
                            ' input SKU. A match gives a string such as
                            ' "BRI:5,MEL:0,PER:2,Total:7".
                            rsWH.Seek("=", Trim(rsDB.Fields("SKU").Value & ""))
                            Dim WHString As String = ""
                            If rsWH.NoMatch = False Then
                                WHString = WHString & "BRI:" & Trim(Val(rsWH.Fields("BRI").Value & ""))
                                WHString = WHString & ",MEL:" & Trim(Val(rsWH.Fields("MEL").Value & ""))
                                WHString = WHString & ",PER:" & Trim(Val(rsWH.Fields("PER").Value & ""))
                                WHString = WHString & ",Total:" & Trim(Val(rsWH.Fields("Total").Value & ""))
                                row("InStkQty") = WHString
                            End If
                        End If

                    End If
                End If

            Next

            ' On success the recordsets are closed before the database. The error path closes them
            ' through the Catch instead.
            rsDB.Close()
            If whstockExists = True Then
                rsWH.Close()
            End If
            dbsv.Close()

            Dim reply As String
            reply = CreateDXFromDataTable(dataSet, 0)
            Return reply

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(rsWH)
            closeRS(rsDB)
            closeDB(dbsv)
            ' The error reply is "!" plus the first 100 characters of the message.
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function

    ''' <summary>
    ''' Returns the input rows with a CustomerPrice column added, or a reply starting with "!". Each
    ''' row goes straight to getPrice with no database lookup, so the input must have whatever
    ''' columns getPrice reads.
    ''' </summary>
    Friend Function GetProductPricingDX(ByVal DBLocation As String _
                                               , ByVal CustCode As String _
                                               , ByVal dxPricing As String) As String
        If CustCode > "" Then CustCode = CustCode.Replace("^", "&").Replace("`", "<")

        Try
            Dim strStatus As String
            ' The lock is checked before the location is resolved by getLocation.
            strStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(strStatus, 1, 1) = "!" Then
                Return strStatus
            End If

            dxPricing = dxPricing.Replace("^", "&").Replace("`", "<")
            DBLocation = getLocation(DBLocation)

            Dim custPrice As New CustomerPricing
            custPrice.dbLocation = DBLocation
            custPrice.CustCode = CustCode
            ' With a blank code, loadCustPrce is skipped, but getPrice still runs for every row.
            If Trim(CustCode) > "" Then
                custPrice.loadCustPrce()
            End If

            Dim dataSet As New DataTable
            dataSet = CreateDataTableFromDX(dxPricing)

            ' CustomerPrice and Brand are added only if missing, so columns the caller sends are
            ' kept.
            If dataSet.Columns.Contains("CustomerPrice") = False Then dataSet.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            If dataSet.Columns.Contains("Brand") = False Then dataSet.Columns.Add("Brand", Type.GetType("System.String"))

            '*** main loop ***
            Dim custCostPrice As Double = 0
            For counter As Integer = 0 To dataSet.Rows.Count - 1
                ' The first "!" reply ends the batch, so no partial result is returned.
                Dim strPrice As String = Trim((custPrice.getPrice(dataSet.Rows(counter))) & "")
                If Mid(strPrice, 1, 1) = "!" Then
                    Throw New Exception(strPrice)
                End If
                dataSet.Rows(counter)("CustomerPrice") = Val(strPrice)
            Next

            Dim reply As String
            reply = CreateDXFromDataTable(dataSet, 0)

            Return reply

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function

#End Region

    ' =====================================
    ' SQL
    ' =====================================
    Private Function getCountSQL(ByVal sql As String) As String
        Dim strReply As String = ""
        Dim strNewSQL As String
        Dim intPosFrom As String
        Dim intPosOrderBy As String

        If InStr(sql, ",", CompareMethod.Binary) > 0 And InStr(sql, ".", CompareMethod.Binary) = 0 And InStr(LCase(sql), "sum", CompareMethod.Binary) = 0 And InStr(LCase(sql), "count", CompareMethod.Binary) = 0 And InStr(LCase(sql), " as ", CompareMethod.Binary) = 0 Then
            Dim pos As String = InStr(LCase(sql), "from ", CompareMethod.Binary)
            Dim strTop As String = Mid(sql, 1, pos)
            Dim arrSQL As String() = strTop.Split(",")
            Dim firstField As String = arrSQL(0)
            Dim counter As Integer
            Dim pos2 As Integer = 0
            Dim lastField As String
            For counter = 1 To Len(firstField)
                If Mid(firstField, counter, 1) = " " Then
                    pos2 = counter
                End If
            Next
            arrSQL(0) = Mid(firstField, pos2, Len(firstField) - pos2 + 1)
            lastField = Trim(arrSQL(arrSQL.Length - 1))
            pos2 = 0
            For counter = 1 To Len(lastField)
                If Mid(lastField, counter, 1) = " " Then
                    pos2 = counter : Exit For
                End If
            Next
            arrSQL(arrSQL.Length - 1) = Mid(lastField, 1, pos2)
            strNewSQL = String.Join(",", arrSQL)
            strNewSQL = strNewSQL.Replace(" ", "")
        End If

        ' Positions are found on a lowercased copy, but the text is cut from the original, so its
        ' case is kept. If "from " is missing, the position is 0 and Mid throws, which this method
        ' does not catch.
        intPosFrom = InStr(LCase(sql), "from ", CompareMethod.Binary)
        intPosOrderBy = InStr(LCase(sql), "order by", CompareMethod.Binary)
        ' A trailing "pivot" is removed the same way as "order by" when the query has no order by.
        If intPosOrderBy = 0 Then intPosOrderBy = InStr(LCase(sql), "pivot", CompareMethod.Binary)
        If intPosOrderBy > 0 Then
            ' The length leaves out the space before the keyword. For "select a from t order by
            ' a", "from " is at 10 and "order by" is at 17, so the reply is "Select Count (*) from
            ' t".
            strReply = "Select Count (*) " & Mid(sql, intPosFrom, intPosOrderBy - intPosFrom - 1)
        Else
            strReply = "Select Count (*) " & Mid(sql, intPosFrom, Len(sql) - intPosFrom + 1)
        End If
        Return strReply
    End Function

End Class
