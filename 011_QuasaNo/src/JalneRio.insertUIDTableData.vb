' Copies rows between Access databases with DAO and SQL, describes table layouts as delimited
' text, rebuilds such text as a DataTable, and issues check-digited barcodes. insertUIDTableData
' gets its column list from GetFieldList, which may add a UID counter column to the source table.
' It can then create the target table with SELECT INTO, and finally inserts one UID range with
' INSERT INTO ... IN. GetTableFieldsDX writes field names, types and sizes joined by "~_", "~|"
' and "~~", and fnCreateDataTable reads that encoding by swapping each pair for one character
' before splitting. The methods other than fnCreateDataTable log a failure and return its message
' prefixed with "!" instead of throwing, and callers test that first character.
Imports System.Web.Services

Partial Public Class JalneRio
    ''' <summary>
    ''' Copies the rows of tablename with fromUID &lt; uid &lt;= ToUID from fromDB into the
    ''' same-named table of toDB, both in the folder dbLocation. For example, fromUID "100" and
    ''' ToUID "200" copy uids 101 to 200. It returns UpdateSQL's result or "!" plus the error.
    ''' </summary>
    Friend Function insertUIDTableData(dbLocation As String, fromDB As String, toDB As String, tablename As String, whereSQL As String, fromUID As String, ToUID As String, createTable As Boolean) As String
        Dim sql As String = ""
        Dim returnVal As String
        Dim recsaffected As Integer = 0
        Dim r As String = ""
        Dim fldList As String
        Dim updateCmd As String = ""
        Dim up As String
        Dim lastCommand As String = ""

        returnVal = ""
        fldList = ""
        up = ""
        Try
            Dim lcn As String = dbLocation
            Dim includeTableName As Boolean = False
            ' A join in whereSQL makes GetFieldList prefix each plain column with its table, so
            ' columns shared with the joined table stay unambiguous.
            If InStr(LCase(whereSQL), " join ") > 0 Then includeTableName = True
            fldList = GetFieldList(dbLocation, fromDB, tablename, True, includeTableName)
            If Mid(fldList, 1, 1) = "!" Then Throw New Exception(fldList)

            If createTable Then
                ' The uid=-1 filter makes SELECT INTO create the target with the listed columns,
                ' UID included, while copying only rows whose uid is -1.
                sql = "Select " & fldList & " INTO [" & PBS.fnULCase(tablename) & "] IN '" & lcn & "\" & toDB & "' FROM [" & tablename & "] where uid=-1"
                r = UpdateSQL(sql, lcn, fromDB, "", True, "")
                If Mid(r, 1, 1) = "!" Then Throw New Exception(r)
            End If

            ' GetFieldList puts "UID" first whenever it adds it, so removing this prefix makes the
            ' insert list every column except UID.
            If UCase(Left(fldList, 4)) = "UID," Then fldList = Mid(fldList, 5)
            sql = "Insert  INTO [" & PBS.fnULCase(tablename) & "] IN '" & lcn & "\" & toDB & "'  Select " & fldList & " FROM [" & tablename & "]"

            ' whereSQL is appended verbatim after FROM, and the range below is added with "and". A
            ' non-empty whereSQL must therefore already end in a WHERE condition, possibly after a
            ' join.
            If whereSQL > "" Then sql = sql + " " & whereSQL
            If whereSQL = "" Then
                sql = sql & "  where uid>" & fromUID & " and uid <= " & ToUID
            Else
                sql = sql & " and " & tablename & ".uid>" & fromUID & " and " & tablename & ".uid <= " & ToUID

            End If
            sql += " order by " & tablename & ".uid"
            updateCmd = "f=updatesql&sql=" & sql & "&lcn=" & lcn & "&db=" & fromDB & "&serverip=&ownerlock=true"

            r = UpdateSQL(sql, lcn, fromDB, "", True, "")
            If Mid(r, 1, 1) = "!" Then Throw New Exception(r)
            returnVal = r
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" + ex.Message
            returnVal = errorMessage
        End Try
        Return returnVal
    End Function
    ''' <summary>
    ''' Returns the comma-separated columns of tblName, leaving out uid. A name that is in the word
    ''' lists below, contains ")" or starts with a digit 1 to 9 is written as [tbl].[name]; for
    ''' example, "120days" in table t gives "[t].[120days]". The database is opened writable because
    ''' a UID counter may be added.
    ''' </summary>
    Friend Function GetFieldList(DBLocation As String, db As String, tblName As String, addUid As Boolean, Optional includeTableName As Boolean = False) As String
        Dim fldnamesx As String = ""
        Dim sqlReturn As String
        Dim found As Boolean = False
        Dim fld As String
        Dim cn As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim fl As Microsoft.Office.Interop.Access.Dao.Field
        Dim hasUid As Boolean
        Dim uidFieldName As String

        Try
            cn = DBEngine.OpenDatabase(getDBLocation(DBLocation) + db, False, False, ";pwd=" & dbPwd)
            fld = ""
            hasUid = False
            found = False
            uidFieldName = ""

            For Each fl In cn.TableDefs(tblName).Fields
                found = False
                If LCase(fl.Name) <> "uid" Then
                    fld = fl.Name

                    If LCase(fld) = "120days" Or LCase(fld) = "current" Or LCase(fld) = "catalog" Then fld = "[" + tblName + "].[" + fld + "]"
                    If LCase(fld) = "group" Or LCase(fld) = "desc" Or LCase(fld) = "value" Or LCase(fld) = "primary" Then fld = "[" + tblName + "].[" + fld + "]"
                    If InStr(fld, ")") > 0 Or Val(Mid(fld, 1, 1)) > 0 Then fld = "[" + tblName + "].[" + fld + "]"
                    ' And binds tighter than Or, so this matches rptcodes.id or tasks.jobid. That
                    ' field is left out of the list and remembered so it can be dropped when UID
                    ' is added.
                    If LCase(fld) = "id" And LCase(tblName) = "rptcodes" Or LCase(fld) = "jobid" And LCase(tblName) = "tasks" Then
                        found = True
                        uidFieldName = fl.Name
                    End If
                    ' Only a name bracketed above can contain "[info].[budget", so this catches
                    ' budget names containing ")". Such fields are omitted, and addUid becomes
                    ' False, so no UID is added to the table or the list.
                    If LCase(tblName) = "info" Then
                        If InStr(LCase(fld), "[info].[budget") > 0 Then
                            found = True
                            addUid = False
                        End If
                    End If

                    If found = False Then
                        If fldnamesx <> "" Then fldnamesx = fldnamesx + ","
                        ' Bracketed names already carry their table, so only plain names get the
                        ' "tbl." prefix.
                        If includeTableName = False Or Left(fld, 1) = "[" Then
                            fldnamesx = fldnamesx + fld
                        Else
                            fldnamesx = fldnamesx + tblName + "." + fld
                        End If
                    End If
                Else
                    hasUid = True
                End If
            Next
            ' The table is altered only after the loop, so the returned list reflects the fields
            ' as they stood before the change.
            If (addUid = True) And (hasUid = False) Then
                If uidFieldName > "" Then cn.Execute("ALTER Table [" & tblName & "] DROP Column " & uidFieldName)
                cn.Execute("ALTER Table [" & tblName & "] Add Column UID COUNTER")
            End If
            cn.Close()
            ' With no other fields the result is just "UID"; otherwise "UID," leads, which
            ' insertUIDTableData relies on.
            If addUid = True Then
                If fldnamesx <> "" Then fldnamesx = "," & fldnamesx
                sqlReturn = "UID" & fldnamesx
            Else
                sqlReturn = fldnamesx
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim errorMessage As String
            errorMessage = "!" + ex.Message
            sqlReturn = errorMessage
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return sqlReturn

    End Function
    ''' <summary>
    ''' sqlCmd holds table names separated by "~~". Each table gives three "~_" lists: names, types
    ''' and sizes, led by the field count, "1" and "2". The lists are joined by "~|", and the tables
    ''' by "~~". For example, fields A (type 4, size 4) and B (type 10, size 50) give
    ''' "2~_A~_B~|1~_4~_10~|2~_4~_50".
    ''' </summary>
    Friend Function GetTableFieldsDX(sqlCmd As String, DBLocation As String, db As String) As String
        Dim tnames As String()
        Dim fieldString As String = ""

        Dim dataXControlCharacter0 As String

        dataXControlCharacter0 = Chr(149)
        sqlCmd = sqlCmd.Replace("~~", dataXControlCharacter0)

        tnames = sqlCmd.Split(CChar(dataXControlCharacter0))
        Dim fields As String = ""
        GetTableFieldsDX = ""
        Dim cn As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try
            Dim c As Integer
            Dim dt As Microsoft.Office.Interop.Access.Dao.Field
            Dim nf As Integer
            Dim thisTable As String
            Dim fn() As String
            Dim sz() As String
            Dim tp() As String
            Dim x As String()

            ' A location with no backslash has its dots turned into backslashes, with a leading
            ' backslash if it has no dot. For example, "data" becomes "\data\" and "a.b" becomes
            ' "a\b\". The "./" form is resolved under the application folder, and an empty value
            ' becomes "c:\pbsvb\".
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For c = 1 To Len(DBLocation)
                    If Mid(DBLocation, c, 1) = "." Then Mid(DBLocation, c, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation += "\"
            ' The third argument opens the database read-only, since this method only reads
            ' TableDefs.
            cn = DBEngine.OpenDatabase(DBLocation + db, False, True, ";pwd=" & dbPwd)
            thisTable = ""
            For x1 As Integer = 0 To tnames.Length - 1
                thisTable = tnames(x1)
                nf = 0
                ' ReDim n gives n+1 slots: slot 0 holds the header and slots 1 to n hold the
                ' fields.
                ReDim fn(cn.TableDefs(thisTable).Fields.Count)
                ReDim tp(cn.TableDefs(thisTable).Fields.Count)
                ReDim sz(cn.TableDefs(thisTable).Fields.Count)
                ReDim x(2)

                fn(nf) = Trim(Str(cn.TableDefs(thisTable).Fields.Count))
                tp(nf) = "1"
                sz(nf) = "2"
                For Each dt In cn.TableDefs(thisTable).Fields
                    nf = nf + 1
                    fn(nf) = Trim(dt.Name)
                    tp(nf) = Trim(dt.Type)
                    sz(nf) = Trim(dt.Size)
                Next
                x(0) = String.Join("~_", fn)
                x(1) = String.Join("~_", tp)
                x(2) = String.Join("~_", sz)
                fieldString = String.Join("~|", x)

                If x1 = 0 Then
                    fields = fields + fieldString
                Else
                    fields = fields & "~~" & fieldString
                End If
            Next

            cn.Close()
            GetTableFieldsDX = fields

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim errorMessage As String
            errorMessage = "!" + ex.Message
            GetTableFieldsDX = errorMessage
            If cn IsNot Nothing Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits dx on "~|". The first piece supplies column names, with its slot 0 skipped, and each
    ''' later piece becomes one row of string values, again skipping slot 0. For single-table output
    ''' of GetTableFieldsDX, this yields a types row and a sizes row.
    ''' </summary>
    Friend Function fnCreateDataTable(dx As String) As DataTable
        Dim tnames As String()
        Dim dataXControlCharacter0 As String
        Dim dataXControlCharacter1 As String
        Dim dataXControlCharacter2 As String
        Dim cnt As Integer
        Dim row As Integer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim tfields As String()
        Dim fields As String()

        dataXControlCharacter0 = Chr(149)
        dataXControlCharacter1 = Chr(151)
        dataXControlCharacter2 = Chr(155)
        dx = dx.Replace("~~", dataXControlCharacter0)
        dx = dx.Replace("~_", dataXControlCharacter1)
        dx = dx.Replace("~|", dataXControlCharacter2)

        tfields = dx.Split(CChar(dataXControlCharacter2))
        fields = tfields(0).Split(CChar(dataXControlCharacter1))

        dt = New DataTable("dt")
        For cnt = 1 To fields.Length - 1
            dt.Columns.Add(fields(cnt), Type.GetType("System.String"))
        Next

        For row = 1 To tfields.Length - 1
            tnames = tfields(row).Split(CChar(dataXControlCharacter1))
            dr = dt.NewRow
            ' Values are placed by position. A piece with fewer values than there are columns
            ' leaves the remaining columns of that row unset.
            For cnt = 1 To tnames.Length - 1
                dr(fields(cnt)) = Trim(tnames(cnt) & "")
            Next
            dt.Rows.Add(dr)
        Next

        Return dt

    End Function
    ''' <summary>
    ''' Reads BarcodeNo from the first Info record, stores it incremented by one, and returns the
    ''' new value followed by a check digit. It returns "" and changes nothing when the stored value
    ''' does not qualify.
    ''' </summary>
    Friend Function assignNextBarcode(dbLocation As String, db As String) As String
        Dim returnVal As String = ""
        Dim cn As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim d As Integer
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim bc1 As String
            Dim bc As Integer
            Dim x As Boolean
            Dim rsa As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim total As Integer
            Dim d1 As String
            Dim postRec As Double
            Dim dbpl As String
            Dim tmp As String
            Dim sqlCmd As String

            cn = DBEngine.OpenDatabase(getDBLocation(dbLocation) + db, False, False, ";pwd=" & dbPwd)
            rs = cn.OpenRecordset("Info")
            x = False
            d = 0
            bc1 = Trim(rs.Fields("BarcodeNo").Value & "")
            ' The value qualifies only if its first three characters read as a number above 0 and
            ' its length is 7 or 8, cut to 7, or 12 or 13, cut to 12.
            If Val(Mid(bc1, 1, 3)) > 0 Then
                If Len(bc1) = 7 Or Len(bc1) = 8 Then
                    bc1 = Mid(bc1, 1, 7)
                    x = True
                End If
                If Len(bc1) = 12 Or Len(bc1) = 13 Then
                    bc1 = Mid(bc1, 1, 12)
                    x = True
                End If
            End If
            If x = True Then
                If EditRec(rs) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                rs.Fields("BarcodeNo").Value = Val(bc1) + 1
                ' Lengths below use the reread stored value, so a carry such as 9999999+1 =
                ' 10000000 gives a length that neither branch handles, and no check digit is
                ' added.
                bc1 = Trim(rs.Fields("BarcodeNo").Value & "")
                If UpdateRec(rs) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                d1 = ""
                bc = 0
                total = 0
                ' Twelve digits use weight 1 on odd positions and 3 on even ones. For
                ' 123456789012, the total is 26 + 22*3 = 92, so the digit is 10 - 2 = 8, giving
                ' 1234567890128.
                If Len(bc1) = 12 Then
                    For d = 1 To 12
                        bc = CInt(Val(Mid(bc1, d, 1)))
                        If d Mod 2 = 0 Then total = total + (bc * 3) Else total = total + bc
                    Next
                    d1 = Trim(Str(10 - (total Mod 10)))
                    ' When the total is a multiple of 10, 10 - 0 gives "10", which becomes "0".
                    If d1 = "10" Then d1 = "0"
                End If
                ' Seven digits use weights 7,9,7,9,7,9,7, and Asc-48 turns each character into its
                ' digit. For 1234567, the total is 7+18+21+36+35+54+49 = 220, and its last digit,
                ' 0, is appended.
                If Len(bc1) = 7 Then
                    total = (Asc(Mid(bc1, 1, 1)) - 48) * 7
                    For d = 2 To 6 Step 2
                        total = total + ((Asc(Mid(bc1, d, 1)) - 48) * 9)
                        total = total + ((Asc(Mid(bc1, d + 1, 1)) - 48) * 7)
                    Next
                    d1 = Right(Str(total), 1)
                End If
                returnVal = bc1 + d1
                postRec = 0
                ' Each barcode issued also takes the next LastPostingUID from BusInfo, which
                ' numbers the log line below.
                rsa = cn.OpenRecordset("BusInfo")
                Call EditRec(rsa)
                rsa.Fields("LastPostingUID").Value = Val(rsa.Fields("LastPostingUID").Value & "") + 1
                postRec = CDbl(rsa.Fields("LastPostingUID").Value)
                Call UpdateRec(rsa)
                rsa.Close()
                ' The log line holds the time, "FNX", the posting number right-aligned in 10
                ' characters, "FX" padded to 10, and the request text with CR and LF removed so it
                ' stays one line.
                If Not processingPBSPostLog Then
                    dbpl = RSet(Str(postRec), 10)
                    tmp = LSet("FX", 10)
                    sqlCmd = "f=assignnextbarcode&dblocation=" & dbLocation & "&db=" & db
                    Dim FXstring As String = Now.ToString("dd/MM/yyyy HH:mm") + " FNX " + dbpl + " " + tmp + " " + sqlCmd.Replace(vbCr, "").Replace(vbLf, "")

                    updatePBSPostLog(dbLocation, FXstring)
                End If
            Else
                returnVal = ""
            End If
            rs.Close()
            cn.Close()
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            returnVal = "!" + ex.Message
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return returnVal
    End Function

End Class
