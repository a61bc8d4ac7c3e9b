' Looks up reference-part records in the PBSRef.mdb Access database and fills their pricing into a
' caller's table. Helpers describe a query's fields, normalise database folder paths and copy
' tables between Access files. GetCustomerRefPricingDX is the text entry point: it checks the read
' lock, decodes ^ and ` back to & and <, turns the DX text into a DataTable, hands it to
' GetCustomerRefPricingDT and serialises the result. The DX-style methods report errors as text
' starting with "!", while GetCustomerRefPricingDT reports them through the returned table's
' TableName. GetFieldsDX and getDBLocation apply the same folder rules, and insertMultiTableData
' calls GetFieldList and UpdateSQL once per table.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Data.OleDb
Imports System.Web.Services
Imports Microsoft.Office.Interop


Partial Public Class JalneRio


    ''' <summary>
    ''' A "!"-prefixed reply from getLockStatus is returned unchanged, so the caller sees the lock
    ''' message instead of data; any exception below is logged and also returned as "!" plus its
    ''' message.
    ''' </summary>
    Friend Function GetCustomerRefPricingDX(ByVal dxRefPart As String, ByVal DBLocation As String, ByVal CustCode As String) As String
        Try
            Dim dstRefPart As DataTable
            Dim dtRefPart As DataTable
            Dim strRefPart As String


            Dim rtn As String = getLockStatus(DBLocation, "READ", "")
            If Mid(rtn, 1, 1) = "!" Then
                Return rtn
            End If

            ' The sender replaces & with ^ and < with ` so the text survives a form post (see
            ' getRemotePbsDataDX); this undoes that before parsing.
            dxRefPart = dxRefPart.Replace("^", "&").Replace("`", "<")
            dstRefPart = CreateDataTableFromDX(dxRefPart)

            ' Failures inside GetCustomerRefPricingDT come back in the table's TableName rather
            ' than as an exception, so this method's catch does not see them.
            dtRefPart = GetCustomerRefPricingDT(dstRefPart, DBLocation, CustCode)
            strRefPart = CreateDXFromDataTable(dtRefPart, 0)
            Return strRefPart
        Catch ex As Exception
            Call PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Fills each row of dtRefPart from the RefPart table of PBSRef.mdb and, when CustCode is
    ''' given, adds a customer price from CustomerPricing. The same table object is changed in place
    ''' and returned, and rows whose reference cannot be found keep their input values.
    ''' </summary>
    Friend Function GetCustomerRefPricingDT(ByVal dtRefPart As DataTable, ByVal DBLocation As String, ByVal CustCode As String) As DataTable
        Dim BasePath As String = System.AppDomain.CurrentDomain.BaseDirectory

        ' A location such as "./data/ref" becomes the application base folder followed by
        ' "data\ref", with every forward slash turned into a backslash.
        If Left(DBLocation, 2) = "./" Then     'Pbsvb51 Supports ServerPath syntax
            DBLocation = BasePath & Mid(DBLocation, 3, Len(DBLocation) - 2)
            For x As Integer = 1 To Len(DBLocation)
                If Mid(DBLocation, x, 1) = "/" Then
                    Mid(DBLocation, x, 1) = "\"
                End If
            Next
        End If

        Try
            Dim cp As New CustomerPricing
            cp.dbLocation = DBLocation
            cp.CustCode = CustCode
            ' Only a non-blank code loads the customer's price file into cp.
            If Trim(CustCode) > "" Then  'CustCode is being passed in for override Pricing situations. i.e.. Intranet 
                cp.loadCustPrce()  'load CustPrce File for this customer
            End If

            ' Each expected column is added with its type when missing, so the reads and writes
            ' below never fail on an absent column; columns already present keep their existing
            ' type.
            If Not dtRefPart.Columns.Contains("UID") Then dtRefPart.Columns.Add("UID", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("RefUID") Then dtRefPart.Columns.Add("RefUID", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Part") Then dtRefPart.Columns.Add("Part", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("PartNo") Then dtRefPart.Columns.Add("PartNo", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("RefPart") Then dtRefPart.Columns.Add("RefPart", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("Barcode") Then dtRefPart.Columns.Add("Barcode", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("AAPI") Then dtRefPart.Columns.Add("AAPI", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("Brand") Then dtRefPart.Columns.Add("Brand", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("GrpCode") Then dtRefPart.Columns.Add("GrpCode", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("SubGroup") Then dtRefPart.Columns.Add("SubGroup", Type.GetType("System.String"))

            If Not dtRefPart.Columns.Contains("PriceLvl") Then dtRefPart.Columns.Add("PriceLvl", Type.GetType("System.String"))
            If Not dtRefPart.Columns.Contains("Price1") Then dtRefPart.Columns.Add("Price1", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Price2") Then dtRefPart.Columns.Add("Price2", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Price3") Then dtRefPart.Columns.Add("Price3", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Price4") Then dtRefPart.Columns.Add("Price4", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Price5") Then dtRefPart.Columns.Add("Price5", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("Price6") Then dtRefPart.Columns.Add("Price6", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("CurrCost") Then dtRefPart.Columns.Add("CurrCost", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("CustomerPrice") Then dtRefPart.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            If Not dtRefPart.Columns.Contains("F8Price") Then dtRefPart.Columns.Add("F8Price", Type.GetType("System.Double"))


            'Connect to RefPart file (this file) so that we can retrieve the data for each RefPart record passed.
            Dim refDB As Microsoft.Office.Interop.Access.Dao.Database
            Dim rst2 As Microsoft.Office.Interop.Access.Dao.Recordset

            ' PBSRef.mdb is opened non-exclusive and read-only. rst2 is a table-type recordset
            ' whose Index is switched between lookups and must be set before each Seek.
            refDB = DBEngine.OpenDatabase(DBLocation & "\PBSRef.mdb", False, True, ";pwd=" & dbPwd)
            rst2 = refDB.OpenRecordset("RefPart")
            rst2.Index = "UID"
            Dim row As DataRow


            'fill the dtRefPart with values...
            For x As Integer = 0 To dtRefPart.Rows.Count - 1
                ' Each row gets its RefUID in this order: a positive RefUID passed in is used
                ' as-is. Otherwise, only when RefPart is non-blank, the code tries the AAPI index,
                ' then the RefPart+Brand index, then a barcode-and-brand query, each step only
                ' while RefUID is still 0.
                row = dtRefPart.Rows(x)
                Dim RefUID As Double = 0
                ' Appending "" turns a DBNull cell into an empty string, so Val gives 0 instead of
                ' raising an error.
                If Val(row("RefUID") & "") > 0 Then 'the record is being passed back with its Unique ID
                    RefUID = row("RefUID")
                ElseIf row("RefPart") & "" > "" Then
                    'Try to retrieve the RefUID by looking it up via the RefPart value 
                    If RefUID = 0 And row("AAPI") & "" > "" Then
                        'in this scenario, First look up the RefPart by the AAPI code
                        rst2.Index = "AAPI"
                        rst2.Seek("=", row("AAPI"))
                        If Not rst2.NoMatch Then
                            RefUID = rst2.Fields("UID").Value
                        End If
                    End If
                    If RefUID = 0 And row("RefPart") & "" > "" And row("brand") & "" > "" Then
                        'in this scenario, we can use the RefPart to lookup the UID Value directly by Means of an INDEX match
                        rst2.Index = "PartBrand"
                        rst2.Seek("=", row("RefPart"), row("Brand"))
                        If Not rst2.NoMatch Then
                            RefUID = rst2.Fields("UID").Value
                        End If
                    End If
                    ' The Barcode index seek only checks that the barcode exists. The query then
                    ' narrows to the matching brand and takes the UID of the first returned
                    ' record, so with several matches the choice follows the query's record order.
                    If RefUID = 0 And row("Barcode") & "" > "" And row("Brand") & "" > "" Then
                        'in this scenario, we have to do a SQL query to look up the unique number in question
                        rst2.Index = "BarCode"
                        rst2.Seek("=", row("Barcode"))
                        If Not rst2.NoMatch Then
                            ' Barcode and brand go in as query parameters, so quotes in either
                            ' value need no escaping.
                            Dim sql2 As String = "PARAMETERS [pBarcode] Text, [pBrand] Text; Select UID,Part,Barcode from Refpart where Barcode = [pBarcode] and brand = [pBrand]"
                            Dim qdf As Microsoft.Office.Interop.Access.Dao.QueryDef = refDB.CreateQueryDef("", sql2)
                            qdf.Parameters("pBarcode").Value = row("Barcode") & ""
                            qdf.Parameters("pBrand").Value = row("Brand") & ""
                            Dim qrst As Microsoft.Office.Interop.Access.Dao.Recordset
                            qrst = qdf.OpenRecordset()
                            If qrst.RecordCount > 0 Then
                                qrst.MoveFirst()
                                RefUID = Val(qrst.Fields("UID").Value & "")
                            End If
                            qrst.Close()
                            qdf.Close()
                        End If
                    End If
                End If

                ' Whichever path supplied RefUID, the UID index seek confirms that the record
                ' exists; when it does not, the row keeps its input values and gets no prices.
                If RefUID > 0 Then
                    rst2.Index = "UID"
                    rst2.Seek("=", RefUID)
                    If Not rst2.NoMatch Then
                        'got a RefPart record.. so copy the processed fields into the target dt...
                            Dim cpr As Double = 0

                            ' Incoming RefPart, Barcode, AAPI and Brand values are overwritten
                            ' with the stored ones, PriceA to PriceF land in Price1 to Price6,
                            ' Cost goes into CurrCost, and F8Price is reset to 0.
                            row("RefUID") = Val(rst2.Fields("UID").Value & "")
                            row("RefPart") = Trim(rst2.Fields("Part").Value & "")
                            row("Barcode") = Trim(rst2.Fields("Barcode").Value & "")
                            row("AAPI") = Trim(rst2.Fields("AAPI").Value & "")
                            row("GrpCode") = Trim(rst2.Fields("Group").Value & "")
                            row("SubGroup") = Trim(rst2.Fields("SubGroup").Value & "")

                            row("Price1") = Val(rst2.Fields("PriceA").Value & "")
                            row("Price2") = Val(rst2.Fields("PriceB").Value & "")
                            row("Price3") = Val(rst2.Fields("PriceC").Value & "")
                            row("Price4") = Val(rst2.Fields("PriceD").Value & "")
                            row("Price5") = Val(rst2.Fields("PriceE").Value & "")
                            row("Price6") = Val(rst2.Fields("PriceF").Value & "")

                            row("CurrCost") = Val(rst2.Fields("Cost").Value & "")
                            row("Brand") = Trim(rst2.Fields("Brand").Value & "")
                            row("F8Price") = 0

                        ' getPrice receives the already-filled row. A reply starting with "!" is
                        ' raised as an exception, which ends the whole loop and is reported
                        ' through TableName below, leaving later rows unfilled.
                        If CustCode > "" Then
                            Dim strPrice As String = Trim(cp.getPrice(row) & "")
                            If Mid(strPrice, 1, 1) = "!" Then
                                Throw New Exception(strPrice)
                            Else
                                row("CustomerPrice") = Val(strPrice)
                            End If

                        End If
                    End If
                End If
            Next

            rst2.Close()
            refDB.Close()
            Return dtRefPart

        Catch ex As Exception
            ' The error is carried back in TableName and the partly filled table is still
            ' returned, so callers must check TableName rather than rely on an exception.
            Call PBS.LogError(Me.GetType.Name & "  " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            dtRefPart.TableName = ex.Message
            Return dtRefPart
        End Try

    End Function

    ''' <summary>
    ''' Describes the columns of strSQL, run against file db under DBLocation, as text. The result
    ''' is three rows joined by "~|", with each row's values joined by "~_": field names, then DAO
    ''' type codes, then sizes, and each row starts with the total record count.
    ''' </summary>
    Friend Function GetFieldsDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim Result As String = ""

        Try
            ' Folder rules, shared with getDBLocation: "." is the base folder, and "./a/b" becomes
            ' the base folder plus "a\b". A value with no backslash has its dots turned into
            ' backslashes, after a leading backslash is added if it has no dot, so "pbs" becomes
            ' "\pbs". A blank value becomes c:\pbsvb, and a trailing backslash is always ensured.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then     'Pbsvb51 Supports ServerPath syntax
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then  'database passed in without file path
                    DBLocation = "\" & DBLocation
                End If
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation &= "\"
            ' Undoes the ^ and ` encoding of & and < applied before the SQL is posted.
            For i As Integer = 1 To Len(strSQL)
                If Mid(strSQL, i, 1) = "^" Then Mid(strSQL, i, 1) = "&"
                If Mid(strSQL, i, 1) = "`" Then Mid(strSQL, i, 1) = "<"
            Next

            Dim db2 As Microsoft.Office.Interop.Access.Dao.Database
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset

            db2 = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            ' The count query reuses the text from "from " up to just before "order by". For
            ' example, in "select a from t order by a", fromPos is 10 and orderbyPos is 17, so Mid
            ' takes 6 characters, "from t". Without "from " the position is 0, Mid raises an
            ' error, and the caller receives "!" text.
            Dim fromPos As Integer = InStr(LCase(strSQL), "from ")
            Dim orderbyPos As Integer = InStr(LCase(strSQL), "order by")
            Dim strSQL2 As String
            If orderbyPos > 0 Then
                strSQL2 = "Select Count (*) " & Mid(strSQL, fromPos, orderbyPos - fromPos - 1)
            Else
                strSQL2 = "Select Count (*) " & Mid(strSQL, fromPos, Len(strSQL) - fromPos + 1)
            End If
            rs = db2.OpenRecordset(strSQL2)
            Dim recCount As String = 0
            If rs.RecordCount > 0 Then
                recCount = rs.Fields(0).Value
            End If
            ' DAO reports an accurate RecordCount only after moving to the last record, hence
            ' MoveFirst then MoveLast.
            rs = db2.OpenRecordset(strSQL)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If

            Dim FieldCount As Integer = rs.Fields.Count
            Dim recs As Integer = rs.RecordCount

            ' Each array has FieldCount+1 slots: slot 0 holds the count and slots 1 to FieldCount
            ' hold one value per field, in field order.
            Dim Row1(FieldCount) As String
            Dim Row2(FieldCount) As String
            Dim Row3(FieldCount) As String
            Dim Rows(3) As String
            Dim x As Integer = 0
            Row1(x) = Trim(Str(recCount))
            For Each Fld As Microsoft.Office.Interop.Access.Dao.Field In rs.Fields
                x = x + 1
                Row1(x) = Fld.Name
            Next

            Rows(0) = String.Join("~_", Row1)
            x = 0
            Row2(x) = Trim(Str(recCount))
            For Each Fld As Microsoft.Office.Interop.Access.Dao.Field In rs.Fields
                x = x + 1
                Row2(x) = Trim(Fld.Type)
            Next
            x = 0
            Row3(x) = Trim(Str(recCount))
            Rows(1) = String.Join("~_", Row2)
            For Each Fld As Microsoft.Office.Interop.Access.Dao.Field In rs.Fields
                x = x + 1
                Row3(x) = Trim(Fld.Size)
            Next
            Rows(2) = String.Join("~_", Row3)
            Result = String.Join("~|", Rows)
            rs.Close()
            db2.Close()

            Return Result
        Catch ex As Exception
            Call PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Dim errMsg As String = "!" & ex.Message
            Return errMsg
        End Try
    End Function

    ''' <summary>
    ''' Applies the same folder rules as GetFieldsDX and returns the path with a trailing backslash.
    ''' For example, "data.sub" has no backslash but has a dot, so it becomes "data\sub\", and ""
    ''' becomes "c:\pbsvb\".
    ''' </summary>
    Friend Function getDBLocation(ByVal dbLocation As String) As String
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then     'dbPeach Supports ServerPath syntax
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then  'database passed in without file path
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Not Right(dbLocation, 1) = "\" Then dbLocation &= "\"

        Return dbLocation
    End Function

    ''' <summary>
    ''' Copies each comma-separated table in NewTable from fromDB into toDB in the dbLocation
    ''' folder. When the field list starts with uid, a SELECT INTO filtered on UID = -1 builds the
    ''' target table, then INSERT INTO ... SELECT copies the rows with their UID values; other
    ''' tables are copied by the SELECT INTO alone.
    ''' </summary>
    Friend Function insertMultiTableData(ByVal dbLocation As String, ByVal fromDB As String, ByVal toDB As String, ByVal NewTable As String) As String
        Dim multipleTable As String = NewTable
        ' Names are split on commas only, so any spaces around them stay part of the table name.
        Dim splitTable As String() = multipleTable.Split(CType(",", Char))
        Dim multipleSQL As String = ""
        Dim SQLstring As String
        Dim CurrentTableName As String
        Dim strSQL As String = ""
        Dim strSQL2 As String = ""
        Dim TableNameOf As String = ""
        Dim fy() As Byte = Nothing
        Dim fieldList As String = ""
        Dim Result As String = ""

        Try
            Dim dbLoc As String = dbLocation
            For Each tableNm As String In splitTable
                TableNameOf = tableNm

                Dim lastDayFY As Boolean = False
                'We need to create empty tables into the new database file for the tables that will be pulled from the Copy Company process
                fieldList = GetFieldList(dbLocation, fromDB, tableNm, True, lastDayFY)
                ' GetFieldList's "!"-prefixed reply is raised so the catch can add the table name
                ' to the message.
                If Mid(fieldList, 1, 1) = "!" Then
                    Throw New Exception(fieldList)
                Else
                    'uid is a field in all tables. can also check for ModDate, but some tables do not have that field.
                    If Mid(LCase(fieldList), 1, 3) = "uid" Then
                        ' The target file path is dbLoc, a backslash and toDB; the new table's
                        ' name goes through PBS.fnULCase, while the source keeps the name as
                        ' given.
                        multipleSQL = "Select " & fieldList & " INTO [" & PBS.fnULCase(tableNm) & "] IN '" & dbLoc & "\" & toDB & "' FROM [" & tableNm & "] where UID =-1"
                    Else
                        multipleSQL = "Select " & fieldList & " INTO [" & PBS.fnULCase(tableNm) & "] IN '" & dbLoc & "\" & toDB & "' FROM [" & tableNm & "] "
                    End If

                    ' UpdateSQL is called with the source database and returns text in which a
                    ' leading "!" means failure.
                    strSQL = UpdateSQL(multipleSQL, dbLoc, fromDB, "", True, "")
                    If Mid(strSQL, 1, 1) = "!" Then
                        Throw New Exception(strSQL)
                    End If

                    If Mid(LCase(fieldList), 1, 3) = "uid" Then
                        CurrentTableName = ""
                        'This will insert Data into the New Empty database files

                        'using this "Select Name, Address, Phone INTO 
                        '    Tbl_Contacts_New IN 'C:\Copy.mdb' From 
                        '    Tbl_Contacts"
                        ' the "Select INTO statement wuld NOT copy <<UID, >> the identity field is skipped

                        'So in order to carry over the identity field we need to do it this way....   ---->>>

                        'INSERT INTO Table1 IN '<external path>\<external file>' ([colList]) SELECT [colList] FROM Table1 

                        'here's an example from MS Doc:
                        'INSERT INTO Tbl_Contacts IN 'C:\Copy.mdb' (ID, Name, Gender, Address) 
                        'SELECT ID, Name, Gender, Address 
                        'FROM Tbl_Contacts; 

                        If LCase(fieldList) = "uid" Then
                            CurrentTableName = fieldList
                        Else
                            CurrentTableName = fieldList
                        End If

                        strSQL2 = "Insert  INTO [" & PBS.fnULCase(tableNm) & "] IN '" & dbLoc & "\" & toDB & "'  Select " & CurrentTableName & " FROM [" & tableNm & "]"
                        strSQL = UpdateSQL(strSQL2, dbLoc, fromDB, "", True, "")
                        If Mid(strSQL, 1, 1) = "!" Then
                            Throw New Exception(strSQL)
                        End If
                    End If
                End If
            Next

            ' Returns the reply from the last UpdateSQL call, so earlier tables' replies are not
            ' reported.
            Return strSQL
        Catch ex As Exception
            Dim errMsg As String = ex.Message & " - Tablename: " & TableNameOf
            Call PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, errMsg)
            ' errorMessage is a class field, so the "!" text also stays there after this call
            ' returns.
            errorMessage = "!" & errMsg
            Return errorMessage
        End Try

    End Function

End Class
