' Bulk maintenance helpers for the Access database pbs.mdb, driven through DAO. Callers send SQL
' with "&" and "<" escaped as "^" and "`", and update instructions as text with rows split by "~|"
' and cells split by "~_". The two update methods resolve the database folder, open a recordset
' from the SQL, and edit each record through EditRec and UpdateRec. The rounding functions are
' called from the percentage update, and the others are standalone price helpers. The paging
' helpers return comma-separated boundary values. Failures are logged and returned as text
' starting with "!", and success returns "Success".
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Services
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Partial Public Class WelriNia

#Region "merged code from Dim code in xxformsubs"

    Friend Function updatePercPriceChange(ByVal dbLocation As String, ByVal selectSQL As String, ByVal updateDX As String, ByVal paramDX As String) As String
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim RecL1 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The two-character markers "~_" and "~|" are first replaced by these single
            ' characters, so that String.Split can split on one character.
            Dim Fld As String = Chr(151), Fld1 As String = Chr(155)

            ' Resolves the folder. "." becomes the application base folder, and "./data/x" becomes
            ' the base folder plus "data\x". A bare name such as "abc" becomes "\abc", a dotted
            ' name "a.b" becomes "a\b", and an empty value becomes "c:\pbsvb". A trailing
            ' backslash is always added.
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then
                    dbLocation = "\" & dbLocation
                End If
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            db1 = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, (";pwd=" & dbPwd))

            ' TaxRateG is read from the first PbsInfo record as a percentage. Appending "" makes a
            ' Null value read as 0.
            RecL1 = db1.OpenRecordset("PbsInfo")
            Dim taxRateG As Single = Val(RecL1.Fields("TaxRateG").Value & "")
            RecL1.Close()

            ' Restores the characters that callers escape: "^" becomes "&" and "`" becomes "<".
            ' For example, "Qty ` 5" becomes "Qty < 5".
            selectSQL = selectSQL.Replace("^", "&")
            selectSQL = selectSQL.Replace("`", "<")
            updateDX = updateDX.Replace("^", "&")
            updateDX = updateDX.Replace("`", "<")

            selectSQL = PBS.setDBOpenString(selectSQL, dbLocation)
            Dim RecL11 As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset(selectSQL)

            ' updateDX has the form target~_percent~_source~_fixed. For example, "Price
            ' A~_110~_Price B~_0" sets price1 to 110% of price2. If there are fewer than four
            ' cells, an index error is caught and returned as "!".
            Dim updates() As String = updateDX.Replace("~_", Fld).Split(Fld)
            Dim updateField As String = updates(0)
            Dim override As Double = Val(updates(1))
            Dim newfield As String = updates(2)
            Dim newvalue As String = Val(updates(3))
            Dim ovride As Double = 0

            ' Only the second "~|" row of paramDX is read, and its "~_" cells are taken by
            ' position 0 to 8. A row with fewer cells fails, and that error is returned as "!".
            Dim prams() As String = paramDX.Replace("~|", Fld1).Split(Fld1)
            Dim updateZeros As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(0))
            Dim flags As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(1))
            Dim jobPrice As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(2))
            Dim taxBuy As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(3))
            Dim taxSell As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(4))
            Dim costBuy As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(5))
            Dim costEx As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(6))
            Dim costSell As Integer = Val(prams(1).Replace("~_", Fld).Split(Fld)(7))
            Dim jobRound As Double = Val(prams(1).Replace("~_", Fld).Split(Fld)(8))

            ' Field labels are lower-cased and have their spaces removed. Letter suffixes a to f
            ' then map to 1 to 6, and "current/fob" maps to currcost. For example, "Price B"
            ' becomes "priceb", then "price2".
            newfield = LCase(newfield).Replace(" ", "")
            newfield = newfield.Replace("pricea", "price1")
            newfield = newfield.Replace("priceb", "price2")
            newfield = newfield.Replace("pricec", "price3")
            newfield = newfield.Replace("priced", "price4")
            newfield = newfield.Replace("pricee", "price5")
            newfield = newfield.Replace("pricef", "price6")
            newfield = newfield.Replace("promoa", "promo1")
            newfield = newfield.Replace("promob", "promo2")
            newfield = newfield.Replace("promoc", "promo3")
            newfield = newfield.Replace("promod", "promo4")
            newfield = newfield.Replace("promoe", "promo5")
            newfield = newfield.Replace("promof", "promo6")
            newfield = newfield.Replace("futurea", "future1")
            newfield = newfield.Replace("futureb", "future2")
            newfield = newfield.Replace("futurec", "future3")
            newfield = newfield.Replace("futured", "future4")
            newfield = newfield.Replace("futuree", "future5")
            newfield = newfield.Replace("futuref", "future6")
            newfield = newfield.Replace("current/fob", "currcost")

            updateField = LCase(updateField).Replace(" ", "")
            updateField = updateField.Replace("pricea", "price1")
            updateField = updateField.Replace("priceb", "price2")
            updateField = updateField.Replace("pricec", "price3")
            updateField = updateField.Replace("priced", "price4")
            updateField = updateField.Replace("pricee", "price5")
            updateField = updateField.Replace("pricef", "price6")
            updateField = updateField.Replace("promoa", "promo1")
            updateField = updateField.Replace("promob", "promo2")
            updateField = updateField.Replace("promoc", "promo3")
            updateField = updateField.Replace("promod", "promo4")
            updateField = updateField.Replace("promoe", "promo5")
            updateField = updateField.Replace("promof", "promo6")
            updateField = updateField.Replace("futurea", "future1")
            updateField = updateField.Replace("futureb", "future2")
            updateField = updateField.Replace("futurec", "future3")
            updateField = updateField.Replace("futured", "future4")
            updateField = updateField.Replace("futuree", "future5")
            updateField = updateField.Replace("futuref", "future6")
            updateField = updateField.Replace("current/fob", "currcost")

            ' An empty selection writes nothing and still returns "Success".
            If RecL11.RecordCount > 0 Then
                RecL11.MoveFirst()
                While Not RecL11.EOF
                    ' A non-zero fixed value wins. Otherwise the source field is scaled by the
                    ' percentage: a price2 of 10.00 with 110 gives 11.00.
                    If newvalue <> 0 Then
                        ovride = newvalue
                    Else
                        ovride = Val(RecL11.Fields(newfield).Value & "") * (override / 100)
                    End If

                    Dim currentTax As Single
                    Dim newCostBuy As Double = 0
                    Dim newCostSell As Double = 0

                    ' Tax applies only when TaxCode is "G" in any case. A TaxRateG of 10 gives
                    ' 0.10, and every other code gives 0.
                    If UCase(RecL11.Fields("TaxCode").Value & "") = "G" Then
                        currentTax = taxRateG / 100
                    Else
                        currentTax = 0
                    End If
                    ' In each group, a later flag overwrites an earlier one. A positive value adds
                    ' tax and a negative value strips the tax share from a tax-inclusive amount.
                    ' For example, with costSell = 1, ovride = 11.00 and a rate of 0.10,
                    ' newCostSell = -(11 / 1.1 × 0.1) = -1.00, which leaves 10.00.
                    If jobPrice = 1 Then newCostBuy = Val(RecL11.Fields("LastCost").Value & "") * currentTax
                    If taxSell = 1 Then newCostBuy = Val(RecL11.Fields("AveCost").Value & "") * currentTax
                    If costEx = 1 Then newCostSell = ovride * currentTax
                    If taxBuy = 1 Then newCostBuy = -((Val(RecL11.Fields("LastCost").Value & "") / (1 + currentTax)) * currentTax)
                    If costBuy = 1 Then newCostBuy = -((Val(RecL11.Fields("AveCost").Value & "") / (1 + currentTax)) * currentTax)
                    If costSell = 1 Then newCostSell = -((ovride / (1 + currentTax)) * currentTax)

                    ' The tax adjustments are added only inside these rounding branches. With any
                    ' other jobRound value, ovride is stored as computed above, unrounded.
                    If jobRound = 0 Or jobRound = 0.01 Then
                        ovride = Rounding(ovride + newCostBuy + newCostSell, 0.01)
                    End If
                    If jobRound = 0.05 Or jobRound = 5 Then
                        ovride = Round5cUp(ovride + newCostBuy + newCostSell)
                    End If
                    If jobRound = 0.1 Or jobRound = 10 Then
                        ovride = Round10cUp(ovride + newCostBuy + newCostSell)
                    End If
                    ' When updateZeros is 0, every record is written. Otherwise, records whose
                    ' result is 0 keep their old value.
                    If updateZeros = 0 Or ovride <> 0 Then
                        EditRec(RecL11)
                        RecL11.Fields(updateField).Value = ovride
                        UpdateRec(RecL11)
                    End If

                    RecL11.MoveNext()
                End While
            End If

            RecL11.Close()
            db1.Close()

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' updateDX holds rows split by "~|", each of the form field~_mode~_value. Every row is applied
    ''' to every selected record, and rows whose first cell is blank are skipped. A row with fewer
    ''' than three cells throws, and the error is returned as "!".
    ''' </summary>
    Friend Function updateBulkChange(ByVal dbLocation As String, ByVal selectSQL As String, ByVal updateDX As String) As String
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim RecL1 As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim Fld As String = Chr(151), Fld1 As String = Chr(155)

            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then
                    dbLocation = "\" & dbLocation
                End If
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            db1 = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, (";pwd=" & dbPwd))

            selectSQL = selectSQL.Replace("^", "&")
            selectSQL = selectSQL.Replace("`", "<")
            updateDX = updateDX.Replace("^", "&")
            updateDX = updateDX.Replace("`", "<")

            selectSQL = PBS.setDBOpenString(selectSQL, dbLocation)

            RecL1 = db1.OpenRecordset(selectSQL)

            Dim i As Integer

            Dim updates() As String = updateDX.Replace("~|", Fld1).Split(Fld1)

            If RecL1.RecordCount > 0 Then
                RecL1.MoveFirst()
                While Not (RecL1.EOF)
                    For i = 0 To updates.Length - 1
                        If Trim(updates(i).Replace("~_", Fld).Split(Fld)(0)) > "" Then
                            Dim updateField As String = Trim(updates(i).Replace("~_", Fld).Split(Fld)(0))
                            Dim newfield As String = Trim(updates(i).Replace("~_", Fld).Split(Fld)(1))
                            Dim newvalue As String = Trim(updates(i).Replace("~_", Fld).Split(Fld)(2))

                            EditRec(RecL1)
                            ' The mode "blank", in any case, writes Null whatever the field type.
                            ' Otherwise the value is converted by the field's DAO type.
                            If LCase(newfield) = "blank" Then
                                RecL1.Fields(updateField).Value = System.DBNull.Value
                            Else
                                If RecL1.Fields(updateField).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                                    RecL1.Fields(updateField).Value = PBS.fnTrue(newvalue)
                                End If
                                ' DAO numbers its types from dbBoolean up to dbDate, so the types
                                ' between them are the numeric ones: byte, integer, long,
                                ' currency, single and double. Val keeps only the leading number,
                                ' so "12abc" gives 12.
                                If RecL1.Fields(updateField).Type > Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean And RecL1.Fields(updateField).Type < Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                                    RecL1.Fields(updateField).Value = Val(newvalue & "")
                                End If
                                ' Field types not covered by these three checks still get EditRec
                                ' and UpdateRec, but no new value.
                                If RecL1.Fields(updateField).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Or RecL1.Fields(updateField).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Or RecL1.Fields(updateField).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbMemo Then
                                    RecL1.Fields(updateField).Value = Trim(newvalue)
                                End If
                            End If
                            UpdateRec(RecL1)
                        End If
                    Next

                    RecL1.MoveNext()
                End While
            End If

            RecL1.Close()
            db1.Close()

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rounds up to the next 0.10. The 0.99 slack lets exact steps stay: 10.00 → 100 + 0.99 → Int
    ''' 100 → 10.00, while 10.01 → 101.09 → 101 → 10.10.
    ''' </summary>
    Friend Function Round10cUp(ByVal temp As Double)
        Return (Int((temp * 10 + 0.99)) / 10)
    End Function

    ''' <summary>
    ''' Same as Round10cUp but in 0.05 steps. For example, 10.01 × 20 = 200.2, plus 0.99 gives
    ''' 201.19, Int gives 201, and 201 / 20 = 10.05.
    ''' </summary>
    Friend Function Round5cUp(ByVal temp As Double)
        Return (Int((temp * 20 + 0.99)) / 20)
    End Function

    ''' <summary>
    ''' Raises the cents to at least .90 and leaves .90 to .99 alone. For example, 12.45 becomes
    ''' 12.90 and 12.95 stays 12.95.
    ''' </summary>
    Function Round90(ByVal temp As Double)
        Dim wholePart As Double = Int(temp)
        Dim cents As Double = (temp - Int(temp)) * 100
        If (cents < 90) Then cents = 90
        Return (wholePart + (cents / 100))
    End Function

    ''' <summary>
    ''' Price-ending codes. "C" always gives .99 and "A" always gives .95. "B" gives .90 when the
    ''' cents, rounded to a whole Integer, exceed 50, and .50 otherwise. "D" goes to a 0.05 step
    ''' with a 0.049 bias, so 12.02 gives Int(241.38) / 20 = 12.05. Any other code rounds to 2
    ''' decimals.
    ''' </summary>
    Friend Function MURound(ByVal Price As Double, ByVal RC As String) As Double
        Dim ciss As Integer, frac As Integer
        If RC = "C" Then
            ciss = Int(Price)
            frac = 99
            Price = ciss + (frac / 100)
        End If
        If RC = "B" Then
            ciss = Int(Price)
            frac = (Price - Int(Price)) * 100
            If frac > 50 Then frac = 90 Else frac = 50
            Price = ciss + (frac / 100)
        End If
        If RC = "A" Then
            ciss = Int(Price)
            frac = Price - Int(Price)
            frac = 95
            Price = ciss + (frac / 100)
        End If
        If RC = "D" Then Price = Int((Price + 0.049) * 20) / 20
        If RC <> "A" And RC <> "B" And RC <> "C" And RC <> "D" Then Price = Round(Price, 2)
        Return Price
    End Function

    ''' <summary>
    ''' Disc is a percentage discount. A trailing "-" then removes tax and a trailing "+" adds tax,
    ''' while a blank Disc returns Price unchanged. Val stops at the sign, so Price 100 with "10+"
    ''' and Taxrate 15 gives 90 × 1.15 = 103.5.
    ''' </summary>
    Friend Function CalcTaxPrice(ByVal Price As Double, ByVal Disc As String, ByVal Taxrate As Single) As Single
        CalcTaxPrice = Price
        If Trim(Disc) = "" Then
            CalcTaxPrice = Price
            Exit Function
        End If
        Price = Price * (100 - Val(Disc)) / 100
        If Right(Trim(Disc), 1) = "-" Then Price = Price / ((100 + Taxrate) / 100)
        If Right(Trim(Disc), 1) = "+" Then Price = Price * ((100 + Taxrate) / 100)
        CalcTaxPrice = Price
    End Function

    ''' <summary>
    ''' Opens the database read-only and walks the table in uid index order. The result starts with
    ''' "0", adds the uid of every maxItems-th record, and ends with the last uid. For example, uids
    ''' 1 to 250 with maxItems 100 give "0,100,200,250". An empty table gives "".
    ''' </summary>
    Friend Function getuidarray(ByVal db As String, ByVal tableName As String, ByVal maxItems As Integer) As String
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            db1 = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            Dim RecL1 As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset(tableName)
            RecL1.Index = "uid"
            Dim uidarray As String = "0", count As Double = 0, tempcount As Double = 0
            If RecL1.RecordCount > 0 Then
                RecL1.MoveFirst()
                While Not RecL1.EOF
                    count = count + 1
                    If count Mod maxItems = 0 Then uidarray &= "," & Trim(Str(RecL1.Fields("uid").Value))
                    tempcount = RecL1.Fields("uid").Value
                    RecL1.MoveNext()
                End While
                uidarray &= "," & Trim(Str(tempcount))
            Else
                uidarray = "" : 
            End If
            RecL1.Close()
            db1.Close()
            Return uidarray
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            Return "!getUIDArray:" & ex.Message
        End Try
    End Function

    Friend Function getdatelist(ByVal db As String, ByVal strSQL As String, ByVal maxItems As Integer) As String
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            db1 = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            Dim RecL1 As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset(strSQL)
            ' The date column is guessed from the SQL text. DueDate is the default. TrnDate is
            ' used if "trndate" appears, and DateOrdered is used if "dateordered" appears, since
            ' that check runs last.
            Dim uidfield As String = "DueDate"

            If InStr(LCase(strSQL), "trndate") > 0 Then uidfield = "TrnDate"
            If InStr(LCase(strSQL), "dateordered") > 0 Then uidfield = "DateOrdered"

            Dim uidarray As String = ""
            Dim count As Double = 0, tempcount As Double = 0
            Dim minDate As String = "", maxDate As String = ""
            Dim first As Boolean = False
            If RecL1.RecordCount > 0 Then
                RecL1.MoveFirst()
                ' Leading rows without a valid date are skipped. If no row has a date, the method
                ' returns "".
                If Not IsDate(RecL1.Fields(uidfield).Value) Then
                    While Not RecL1.EOF
                        If IsDate(RecL1.Fields(uidfield).Value) Then Exit While
                        RecL1.MoveNext()
                    End While
                    If RecL1.EOF Then RecL1.Close() : db1.Close() : Return ""
                End If
                ' minDate holds the last boundary date added, not a minimum.
                uidarray = Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy")
                minDate = Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy")
                While Not RecL1.EOF
                    count = count + 1 : tempcount = tempcount + 1
                    ' After maxItems rows, a boundary is added only where the date changes, so one
                    ' date is never split across two pages. For example, with maxItems 2, the
                    ' dates D1,D1,D2,D3 give "D1,D2,D3".
                    If tempcount >= maxItems Then
                        If Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy") <> minDate Then
                            uidarray &= "," & Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy")
                            minDate = Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy")
                            tempcount = 0
                        End If
                    End If
                    RecL1.MoveNext()
                End While
                RecL1.MoveLast()
                maxDate = Format(RecL1.Fields(uidfield).Value, "dd/MMM/yyyy")
                If minDate > "" Then
                    If maxDate <> minDate Then uidarray &= "," & maxDate
                End If
                If uidarray > "" Then
                    ' Always returns at least two entries. If all rows share one date D, the
                    ' result is "D,D".
                    If uidarray.Split(",").Length = 1 Then uidarray = uidarray & "," & maxDate
                End If
            Else
                uidarray = "" : 
            End If
            RecL1.Close()
            db1.Close()
            Return uidarray
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            Return "!getDateList:" & ex.Message
        End Try
    End Function

    Friend Function getDBversion(ByVal dbLocation As String, ByVal db As String) As String
        ' SQL Server and MySQL connections report a fixed name. Any other connection falls through
        ' to the Access check.
        If PBS.isSQLConnection(dbLocation, "") Then
            If PBS.isSQLServer Then
                Return "SQLServer"
            ElseIf PBS.isMYSQL Then
                Return "MYSql"
            End If
        End If
        Dim dbVersion As String = ""
        Try
            Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, (";pwd=" & dbPwd))

            ' Returns the value of the first database property whose name contains "version" in
            ' any case.
            For Each p In db1.Properties
                If InStr(LCase(p.Name), "version") > 0 Then
                    dbVersion = p.Value
                    Exit For
                End If
            Next
            db1.Close()
            If dbVersion > "" Then Return dbVersion Else Return "!getDBVersion: Version Not Found"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!getDBVersion: " & ex.Message
        End Try
    End Function
#End Region

End Class
