' Applies bulk edits to Access tables through DAO: a price change built from a percentage or a
' fixed amount with optional tax adjustments, and a generic per-field change, each applied to the
' records returned by a caller-supplied select. Both update methods follow the same order: resolve
' the folder, open the database, undo the "^"/"`" escaping of the SQL and payload, swap the "~|"
' and "~_" tokens for single separator characters and split on them, and edit each record. They
' then increment BusInfo.LastPostingUID in pbs.mdb and, unless processingPBSPostLog is set, append
' an FNX line to the post log. On failure they log the error, close the database and return the
' message with a leading "!". The rounding helpers serve the price change, and getuidarray returns
' uid boundaries for paging through a table.
Imports System.Security
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports QuasaNo.PBS
Imports Microsoft.Reporting.WebForms

Partial Public Class JalneRio


    ''' <summary>
    ''' Sets one target field on each selected record to a new price, then returns "Success" or "!"
    ''' plus the error message. The price comes from updateDX, as a fixed amount or a percentage of
    ''' a source field. It is then adjusted for tax according to flags in paramDX and rounded to the
    ''' step those flags name.
    ''' </summary>
    Friend Function updatePercPriceChange(dbLocation As String, selectSQL As String, updateDX As String, paramDX As String) As String

        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            Dim usFieldDelimiter As String
            Dim usFieldQualifier As String

            ' These single characters replace the "~_" and "~|" tokens so each payload can be
            ' split with Split on one Char.
            usFieldDelimiter = CStr(Chr(151))
            usFieldQualifier = CStr(Chr(155))

            ' Folder resolution: "." becomes the application base directory, and "./data/x"
            ' becomes the base directory plus "data\x".
            If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If

            ' A name with no backslash is treated as a dotted path, so "pbs.sub" becomes "pbs\sub"
            ' and a bare "pbs" becomes "\pbs".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If

            ' An empty location falls back to c:\pbsvb, and a trailing backslash is ensured so
            ' that a file name can be appended.
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)


            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            ' TaxRateG is read from the first PbsInfo row as a percentage; a null value becomes 0
            ' through the empty-string concatenation and Val.
            rs = db.OpenRecordset("PbsInfo")
            Dim gst As Single
            gst = Val(rs.Fields("TaxRateG").Value & "")
            rs.Close()

            ' The SQL and payload arrive with "&" and "<" escaped as "^" and "`". They are decoded
            ' here, and "&" is escaped back to "^" when written to the post log.
            selectSQL = selectSQL.Replace("^", "&")
            selectSQL = selectSQL.Replace("`", "<")

            updateDX = updateDX.Replace("^", "&")
            updateDX = updateDX.Replace("`", "<")

            Dim percChange As Double
            Dim itemLookupRecs As Microsoft.Office.Interop.Access.Dao.Recordset
            ' setDBOpenString is applied before the select is opened, and the value it returns is
            ' also the one that gets logged.
            selectSQL = setDBOpenString(selectSQL, dbLocation)
            itemLookupRecs = db.OpenRecordset(selectSQL)
            ' updateDX has four "~_"-separated parts: target field, percentage, source field and
            ' fixed amount. Fewer parts make the indexing below throw, which ends in the catch.
            Dim singleItemUpdate As String = updateDX.Replace("~_", usFieldDelimiter)
            Dim singleItemUpdateArr As String()
            singleItemUpdateArr = singleItemUpdate.Split(CChar(usFieldDelimiter))
            Dim fieldName As String = singleItemUpdateArr(0)
            percChange = Val(singleItemUpdateArr(1))
            Dim fieldChg As String = singleItemUpdateArr(2)
            Dim fixedChg As String = Val(singleItemUpdateArr(3))
            Dim fixedChgAmt As Double = 0

            Dim paramDXArr As String()
            ' paramDX is split on "~|" and only element 1 is used. It holds twelve "~_"-separated
            ' settings in this order: auto-change flag, sign, last cost, PBS last cost, average
            ' cost, PBS average cost, current cost, stock on hand, rounding step, effective date,
            ' promotion start and promotion finish.
            Dim percChgSignStr As String = paramDX.Replace("~|", usFieldQualifier)
            paramDXArr = percChgSignStr.Split(CChar(usFieldQualifier))
            Dim percChgSign As Integer
            Dim percChgDecimals As Double
            Dim affectCurrentCost As Integer
            Dim affectLastCost As Integer
            Dim affectAveCost As Integer
            Dim affectStockOnHand As Integer
            Dim affectPBSLastCost As Integer
            Dim affectPBSAveCost As Integer
            Dim effectiveDate As String
            Dim StdCostPercChg As Double
            Dim currCostChg As Double
            Dim taxRate As Single
            Dim autoChgPrice As Integer
            Dim autoChgStDate As String
            Dim autoChgFinDate As String

            autoChgPrice = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(0))
            percChgSign = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(1))
            affectLastCost = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(2))
            affectPBSLastCost = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(3))
            affectAveCost = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(4))
            affectPBSAveCost = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(5))
            affectCurrentCost = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(6))
            affectStockOnHand = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(7))
            percChgDecimals = Val(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(8))
            effectiveDate = Trim(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(9))
            autoChgStDate = Trim(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(10))
            autoChgFinDate = Trim(paramDXArr(1).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(11))

            ' Field names are lower-cased, stripped of spaces and have letter suffixes mapped to
            ' column numbers, so "Price A" becomes "price1" and "Current/FOB" becomes "currcost".
            fieldChg = LCase(fieldChg).Replace(" ", "")
            fieldChg = fieldChg.Replace("pricea", "price1")
            fieldChg = fieldChg.Replace("priceb", "price2")
            fieldChg = fieldChg.Replace("pricec", "price3")
            fieldChg = fieldChg.Replace("priced", "price4")
            fieldChg = fieldChg.Replace("pricee", "price5")
            fieldChg = fieldChg.Replace("pricef", "price6")
            fieldChg = fieldChg.Replace("promoa", "promo1")
            fieldChg = fieldChg.Replace("promob", "promo2")
            fieldChg = fieldChg.Replace("promoc", "promo3")
            fieldChg = fieldChg.Replace("promod", "promo4")
            fieldChg = fieldChg.Replace("promoe", "promo5")
            fieldChg = fieldChg.Replace("promof", "promo6")
            fieldChg = fieldChg.Replace("futurea", "future1")
            fieldChg = fieldChg.Replace("futureb", "future2")
            fieldChg = fieldChg.Replace("futurec", "future3")
            fieldChg = fieldChg.Replace("futured", "future4")
            fieldChg = fieldChg.Replace("futuree", "future5")
            fieldChg = fieldChg.Replace("futuref", "future6")
            fieldChg = fieldChg.Replace("current/fob", "currcost")

            ' The target field goes through the same mapping as the source field.
            fieldName = LCase(fieldName).Replace(" ", "")
            fieldName = fieldName.Replace("pricea", "price1")
            fieldName = fieldName.Replace("priceb", "price2")
            fieldName = fieldName.Replace("pricec", "price3")
            fieldName = fieldName.Replace("priced", "price4")
            fieldName = fieldName.Replace("pricee", "price5")
            fieldName = fieldName.Replace("pricef", "price6")
            fieldName = fieldName.Replace("promoa", "promo1")
            fieldName = fieldName.Replace("promob", "promo2")
            fieldName = fieldName.Replace("promoc", "promo3")
            fieldName = fieldName.Replace("promod", "promo4")
            fieldName = fieldName.Replace("promoe", "promo5")
            fieldName = fieldName.Replace("promof", "promo6")
            fieldName = fieldName.Replace("futurea", "future1")
            fieldName = fieldName.Replace("futureb", "future2")
            fieldName = fieldName.Replace("futurec", "future3")
            fieldName = fieldName.Replace("futured", "future4")
            fieldName = fieldName.Replace("futuree", "future5")
            fieldName = fieldName.Replace("futuref", "future6")
            fieldName = fieldName.Replace("current/fob", "currcost")

            ' The RecordCount check keeps MoveFirst from running on an empty recordset.
            If itemLookupRecs.RecordCount > 0 Then
                itemLookupRecs.MoveFirst()

                Do While Not itemLookupRecs.EOF

                    ' A nonzero fixed amount wins. Otherwise the amount is the source value times
                    ' percentage/100, so a source of 20 with 110 gives 22, which is a new value
                    ' rather than an increase.
                    If fixedChg <> 0 Then fixedChgAmt = fixedChg Else fixedChgAmt = (Val(itemLookupRecs.Fields(fieldChg).Value & "") * (percChange / 100))


                    StdCostPercChg = 0
                    currCostChg = 0

                    ' Only TaxCode "G", in any case, uses the PbsInfo rate; every other code gives
                    ' a zero rate, so all the adjustments below come to 0.
                    If UCase(itemLookupRecs.Fields("TaxCode").Value & "") = "G" Then
                        taxRate = gst / 100
                    Else
                        taxRate = 0
                    End If

                    ' The cost adjustments overwrite rather than add, so when several flags are 1
                    ' the last one set in this sequence decides StdCostPercChg. The plain flags
                    ' add the tax on cost, so LastCost 10 at 10% gives +1.
                    If affectLastCost = 1 Then StdCostPercChg = Val(itemLookupRecs.Fields("LastCost").Value & "") * taxRate
                    If affectAveCost = 1 Then StdCostPercChg = Val(itemLookupRecs.Fields("AveCost").Value & "") * taxRate

                    ' Current cost adds tax on the new amount, so 22 at 10% gives +2.2.
                    If affectCurrentCost = 1 Then currCostChg = fixedChgAmt * taxRate
                    ' The PBS flags subtract the tax contained in a tax-inclusive cost: 11 / 1.1 *
                    ' 0.1 = 1, so StdCostPercChg becomes -1.
                    If affectPBSLastCost = 1 Then StdCostPercChg = -(Val(itemLookupRecs.Fields("LastCost").Value & "") / (1 + taxRate) * taxRate)
                    If affectPBSAveCost = 1 Then StdCostPercChg = -(Val(itemLookupRecs.Fields("AveCost").Value & "") / (1 + taxRate) * taxRate)

                    ' Stock on hand is checked after current cost and overrides it, subtracting
                    ' the tax inside the amount: 22 / 1.1 * 0.1 = 2, giving -2 and a result of 20.
                    If affectStockOnHand = 1 Then currCostChg = -(fixedChgAmt / (1 + taxRate) * taxRate)

                    ' The adjustments are added only inside these rounding branches. Step 0 or
                    ' 0.01 goes to Rounding with 0.01, 0.05 or 5 goes to Round5cUp, and 0.1 or 10
                    ' goes to Round10cUp. With any other step the amount is written unadjusted and
                    ' unrounded.
                    If percChgDecimals = 0 Or percChgDecimals = 0.01 Then fixedChgAmt = Rounding(fixedChgAmt + StdCostPercChg + currCostChg, 0.01)
                    If percChgDecimals = 0.05 Or percChgDecimals = 5 Then fixedChgAmt = Round5cUp(fixedChgAmt + StdCostPercChg + currCostChg)
                    If percChgDecimals = 0.1 Or percChgDecimals = 10 Then fixedChgAmt = Round10cUp(fixedChgAmt + StdCostPercChg + currCostChg)

                    ' With the auto-change flag at 0 every record is written; otherwise records
                    ' whose amount came to 0 are left untouched.
                    If autoChgPrice = 0 Or fixedChgAmt <> 0 Then
                        EditRec(itemLookupRecs)
                        itemLookupRecs.Fields(fieldName).Value = fixedChgAmt
                        ' Each date is written only when a non-empty value was supplied, so
                        ' existing dates are kept otherwise.
                        If effectiveDate > "" Then itemLookupRecs.Fields("FutStartDT").Value = effectiveDate
                        If autoChgStDate > "" Then itemLookupRecs.Fields("proSTDate").Value = autoChgStDate
                        If autoChgFinDate > "" Then itemLookupRecs.Fields("proFinDate").Value = autoChgFinDate
                        UpdateRec(itemLookupRecs)
                    End If
                    itemLookupRecs.MoveNext()

                Loop

            End If

            itemLookupRecs.Close()

            Dim LastPostingUID As Double
            LastPostingUID = 0
            Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The posting counter in BusInfo is incremented after the edits, and its new value
            ' tags the log line; a null counter starts from 1.
            rs1 = db.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rs1)
            rs1.Fields("LastPostingUID").Value = Val(rs1.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rs1.Fields("LastPostingUID").Value
            UpdateRec(rs1)
            rs1.Close()

            db.Close()

            ' The log line is skipped while processingPBSPostLog is set. It holds the time, "FNX",
            ' the counter right-aligned in 10 characters, "FX" padded to 10, and the function key
            ' with its arguments. CR and LF are removed so that it stays one line.
            If processingPBSPostLog = False Then
                Dim pbsPostLogCode, pbsPostLogTransCode, pbsPostLogStr As String
                pbsPostLogCode = RSet(Str(LastPostingUID), 10)
                pbsPostLogTransCode = LSet("FX", 10)
                pbsPostLogStr = "f=updatepercpricechangedx&dblocation=" & dbLocation & "&selectsql=" & selectSQL.Replace("&", "^") & "&updatedx=" & updateDX.Replace("&", "^") & "&paramdx=" & paramDX
                pbsPostLogStr = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & pbsPostLogCode & " " & pbsPostLogTransCode & " " & pbsPostLogStr.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, pbsPostLogStr)
            End If

            Return "Success"

        Catch ex As Exception

            ' db may still be Nothing if opening failed; closeDB is called either way before the
            ' error is logged.
            closeDB(db)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Writes field values from updateDX into every record returned by the select, in the database
    ''' file named by db (pbs.mdb when empty). Returns "Success" or "!" plus the message.
    ''' </summary>
    Friend Function updateBulkChange(dbLocation As String, selectSQL As String, updateDX As String, Optional db As String = "") As String

        Dim dbbulk As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            Dim usFieldDelimiter As String
            Dim usFieldQualifier As String

            usFieldDelimiter = CStr(Chr(151))
            usFieldQualifier = CStr(Chr(155))

            If db = "" Then db = "pbs.mdb"

            If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If

            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If

            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

            ' dbLocation already ends in a backslash, so the file name is appended directly.
            dbbulk = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            selectSQL = selectSQL.Replace("^", "&")
            selectSQL = selectSQL.Replace("`", "<")

            updateDX = updateDX.Replace("^", "&")
            updateDX = updateDX.Replace("`", "<")

            Dim bulkItems() As String
            Dim bulkItemRecs As Microsoft.Office.Interop.Access.Dao.Recordset
            selectSQL = setDBOpenString(selectSQL, dbLocation)
            bulkItemRecs = dbbulk.OpenRecordset(selectSQL)
            ' Each "~|" item is a "~_"-separated triple: field name, a value checked only for the
            ' word "blank", and the value actually written.
            bulkItems = updateDX.Replace("~|", usFieldQualifier).Split(CChar(usFieldQualifier))

            If bulkItemRecs.RecordCount > 0 Then
                bulkItemRecs.MoveFirst()

                Do While Not bulkItemRecs.EOF

                    ' Every item is edited and saved separately, so a record with three items goes
                    ' through EditRec and UpdateRec three times.
                    For i As Integer = 0 To bulkItems.Length - 1

                        ' Items whose field name is empty, such as the one after a trailing "~|",
                        ' are skipped.
                        If Trim(bulkItems(i).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(0)) > "" Then

                            Dim fldTitle, fldValue, fldType As String

                            fldTitle = Trim(bulkItems(i).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(0))
                            fldValue = Trim(bulkItems(i).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(1))
                            fldType = Trim(bulkItems(i).Replace("~_", usFieldDelimiter).Split(CChar(usFieldDelimiter))(2))

                            EditRec(bulkItemRecs)

                            ' A second part of "blank", in any case, sets the field to Null
                            ' whatever its type.
                            If LCase(fldValue) = "blank" Then
                                bulkItemRecs.Fields(fldTitle).Value = DBNull.Value
                            Else
                                ' The third part is converted by DAO field type. Type 1 (Boolean)
                                ' goes through PBS.fnTrue, types 2 to 7 (numeric and currency)
                                ' through Val, and types 8, 10 and 12 (date, text, memo) are
                                ' stored as trimmed text. Fields of any other type keep their
                                ' value, although the record is still saved.
                                If bulkItemRecs.Fields(fldTitle).Type = 1 Then bulkItemRecs.Fields(fldTitle).Value = PBS.fnTrue(fldType)
                                If bulkItemRecs.Fields(fldTitle).Type > 1 And bulkItemRecs.Fields(fldTitle).Type < 8 Then bulkItemRecs.Fields(fldTitle).Value = Val(fldType & "")
                                If bulkItemRecs.Fields(fldTitle).Type = 8 Or bulkItemRecs.Fields(fldTitle).Type = 10 Or bulkItemRecs.Fields(fldTitle).Type = 12 Then bulkItemRecs.Fields(fldTitle).Value = Trim(fldType)
                            End If
                            UpdateRec(bulkItemRecs)

                        End If

                    Next

                    bulkItemRecs.MoveNext()

                Loop

            End If

            bulkItemRecs.Close()

            dbbulk.Close()
            ' The counter lives in pbs.mdb, so that file is reopened even when the edits went to
            ' another database.
            dbbulk = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)

            Dim LastPostingUID As Double
            LastPostingUID = 0
            Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset
            rs1 = dbbulk.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rs1)
            rs1.Fields("LastPostingUID").Value = Val(rs1.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rs1.Fields("LastPostingUID").Value
            UpdateRec(rs1)
            rs1.Close()

            dbbulk.Close()

            If processingPBSPostLog = False Then
                Dim pbsPostLogCode, pbsPostLogTransCode, pbsPostLogStr As String
                pbsPostLogCode = RSet(Str(LastPostingUID), 10)
                pbsPostLogTransCode = LSet("FX", 10)
                ' The db argument is logged after defaulting, so an empty value is recorded as
                ' pbs.mdb.
                pbsPostLogStr = "f=updatebulkchangedx&dblocation=" & dbLocation & "&selectsql=" & selectSQL.Replace("&", "^") & "&updatedx=" & updateDX.Replace("&", "^") & "&db=" & db
                pbsPostLogStr = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & pbsPostLogCode & " " & pbsPostLogTransCode & " " & pbsPostLogStr.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, pbsPostLogStr)
            End If

            Return "Success"

        Catch ex As Exception

            closeDB(dbbulk)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Rounds up to 10 cents: 1.23 gives 12.3 + 0.99 = 13.29, Int 13, so 1.3. A value already on
    ''' the step stays, as 1.2 gives 12.99 and so 1.2.
    ''' </summary>
    Friend Function Round10cUp(temp As Double)
        Return Int(temp * 10 + 0.99) / 10
    End Function

    ''' <summary>
    ''' Rounds up to 5 cents the same way: 1.23 gives 24.6 + 0.99 = 25.59, Int 25, so 1.25.
    ''' </summary>
    Friend Function Round5cUp(temp As Double)
        Return Int(temp * 20 + 0.99) / 20
    End Function

    ''' <summary>
    ''' Raises the cents to at least 90 while keeping the whole part, so 3.45 gives 3.90 and 3.95
    ''' stays 3.95.
    ''' </summary>
    Function Round90(temp As Double)

        Dim bas, cents As Double

        bas = Int(temp)
        cents = ((temp - Int(temp)) * 100)

        If cents < 90 Then cents = 90

        Return bas + (cents / 100)

    End Function

    ''' <summary>
    ''' Applies the price-ending rule named by RC and returns the result.
    ''' </summary>
    Friend Function MURound(Price As Double, RC As String) As Double

        Dim trunc, cents As Integer

        ' C keeps the whole part and sets the cents to 99, so 3.42 becomes 3.99.
        If RC = "C" Then
            trunc = Int(Price)
            cents = 99
            Price = trunc + (cents / 100)
        End If

        ' B sets the cents to 50 when they are 50 or less and to 90 otherwise, so 3.42 gives 3.50
        ' and 3.67 gives 3.90. Assigning to the Integer cents first rounds the fraction to a whole
        ' cent.
        If RC = "B" Then
            trunc = Int(Price)
            cents = ((Price - Int(Price)) * 100)
            If cents <= 50 Then cents = 50 Else cents = 90
            Price = trunc + (cents / 100)
        End If

        ' A sets the cents to 95, so 3.42 becomes 3.95.
        If RC = "A" Then
            trunc = Int(Price)
            cents = Price - Int(Price)
            cents = 95
            Price = trunc + (cents / 100)
        End If

        ' D snaps to a 5-cent step after adding 0.049: (3.42 + 0.049) * 20 = 69.38, Int 69, then /
        ' 20 = 3.45.
        If RC = "D" Then
            Price = Int((Price + 0.049) * 20) / 20
        End If

        ' Any other code, including an empty one, rounds to 2 decimals.
        If RC <> "A" And RC <> "B" And RC <> "C" And RC <> "D" Then Price = Math.Round(Price, 2)

        MURound = Price

    End Function

    ''' <summary>
    ''' Applies a discount from Disc and can then move tax in or out; an empty or blank Disc returns
    ''' Price unchanged.
    ''' </summary>
    Friend Function CalcTaxPrice(Price As Double, Disc As String, Taxrate As Single) As Single

        CalcTaxPrice = Price
        If Trim(Disc) = "" Then
            CalcTaxPrice = Price
        Else

            ' Val reads the leading number, so "10+" discounts by 10% and 100 becomes 90.
            Price = Price * (100 - Val(Disc)) / 100

            ' A trailing "-" then removes tax at Taxrate percent (90 / 1.1 = 81.82), and a
            ' trailing "+" adds it (90 * 1.1 = 99); the result is returned as Single.
            If Right(Trim(Disc), 1) = "-" Then
                Price = Price / ((100 + Taxrate) / 100)
            End If

            If Right(Trim(Disc), 1) = "+" Then
                Price = Price * ((100 + Taxrate) / 100)
            End If

            CalcTaxPrice = Price

        End If

    End Function

    ''' <summary>
    ''' Returns a comma list of uid boundaries for paging through tableName in batches of maxItems:
    ''' "0", then the uid of every maxItems-th record, then the last uid. Five records with uids 1
    ''' to 5 and maxItems 2 give "0,2,4,5". With showRecordCount, "~~" and the count are appended.
    ''' </summary>
    Friend Function getuidarray(db As String, tableName As String, maxItems As Integer, Optional filterSQL As String = "", Optional showRecordCount As Boolean = False) As String

        Dim dbthis As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            ' Here db is a full file path, and the database is opened read-only.
            dbthis = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)

            filterSQL = filterSQL.Replace("^", "&").Replace("`", "<")

            Dim titlesrs As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Without a filter the table is walked through its uid index; with one, a query orders
            ' by uid, so both paths see records in uid order.
            If filterSQL = "" Then
                titlesrs = dbthis.OpenRecordset(tableName)
                titlesrs.Index = "uid"
            Else
                titlesrs = dbthis.OpenRecordset("select * from " & tableName & " where " & filterSQL & " order by uid")
            End If

            getuidarray = "0"

            Dim recCount As Double = 0
            Dim endrec As Double = 0

            If titlesrs.RecordCount > 0 Then
                titlesrs.MoveFirst()
                Do While Not titlesrs.EOF

                    recCount = recCount + 1
                    If recCount Mod maxItems = 0 Then getuidarray = getuidarray & "," & Trim(Str(titlesrs.Fields("uid").Value))
                    endrec = titlesrs.Fields("uid").Value
                    titlesrs.MoveNext()

                Loop
                getuidarray = getuidarray & "," & Trim(Str(endrec))
            Else
                ' No rows yields an empty string, or "~~0" when the count is requested.
                getuidarray = ""
            End If

            If showRecordCount = True Then getuidarray = getuidarray + "~~" + Trim(Str(recCount))

            titlesrs.Close()
            dbthis.Close()

        Catch error_t As Exception

            closeDB(dbthis)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, error_t.Message)

            ' After logging, errors are returned with the "!getUIDArray:" prefix.
            Return "!getUIDArray:" & error_t.Message

        End Try

    End Function

End Class
