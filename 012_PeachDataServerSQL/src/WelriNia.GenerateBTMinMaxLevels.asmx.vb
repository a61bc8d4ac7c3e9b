' Builds a stock-transfer or buying list by comparing each product's quantities in two consignment
' areas of an Access database, and checks and evaluates user formulas by compiling generated VB
' code at run time. GenerateBTMinMaxLevels opens PBS.Mdb through DAO. It filters Product by
' options read from orderO with getO, seeks the part's ProdCsgn rows for the from and to areas,
' and returns "~|"-separated records of "~_"-separated fields, with record 0 as a header.
' checkFormula turns {Table.Field} references into columns of a one-row DataTable and stores the
' rewritten formula in column 0's "Formula" extended property. generateDTFormula turns each column
' formula into VB statements, uppercases quoted text with ucaseSQL, wraps the result with
' buildFunctionWrapper and compiles it in memory. Failure is signalled by a leading "!" in the
' returned string or DataTable name.
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Configuration
Imports System.Data.SqlClient
Imports GemBox
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports System.Configuration.ConfigurationManager
Imports System.Web.Mail.SmtpMail
Imports System.Web.Mail.MailMessage
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.UI
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.ComponentModel
Imports System.Web.Hosting
Imports System.Web.Mail
Imports Access = Microsoft.Office.Interop.Access
Imports System.Security
Imports System.Web.Security.AntiXss
Imports Microsoft.ReportingServices
Imports Microsoft.CSharp
Imports System.Data.DataTableExtensions
Imports System.Reflection
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Xml

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


#Region "Search"
    ''' <summary>
    ''' This is for Backorder and Minmax buyers sheet
    ''' </summary>
    Private Function GenerateBTMinMaxLevels(orderO() As String, fromArea As String, toArea As String, DBLocation As String) As String
        ' db is declared outside the Try so the Catch can close it.
        Dim sResult As String = ""
        Dim db As Dao.Database = Nothing
        Try

            Dim dbProduct As Dao.Recordset
            Dim dbInfo As Dao.Recordset
            Dim dbProdCsgn As Dao.Recordset

            Dim dbPBSInfo As Access.Dao.Recordset

            Dim dbBusInfo As Access.Dao.Recordset

            Dim sPicDir As String

            sPicDir = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' Normalises DBLocation. "." becomes the application base directory. "./data/x"
            ' becomes the base directory plus "data\x". A name without a backslash has its dots
            ' turned into backslashes, and gets a leading backslash when it has no dot, so "acme"
            ' becomes "\acme\". An empty value falls back to c:\pbsvb, and a trailing backslash is
            ' always ensured.
            If DBLocation = "." Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' Opens PBS.Mdb not exclusive and read-only, with the password held in dbPwd.
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" + dbPwd)

            ' arRec has room for the header plus up to 1000 result rows. arFld has seven slots but
            ' only slots 0 to 5 are filled, so each joined row ends with an empty last field.
            Dim arRec(1000) As Object
            Dim arFld(6) As Object
            'Fill the first row 
            arFld(0) = "recordcount"
            arFld(1) = "part"
            arFld(2) = "description"
            arFld(3) = "fromareaqty"
            arFld(4) = "toareaqty"
            arFld(5) = "orderqty"

            ' The header row holds the field names, and its first field is overwritten with the
            ' record count further down.
            arRec(0) = Join(arFld, "~_")
            Dim sSQL As String = ""

            ' Only dbInfo is read in the loop, for its ROBelow flag, and only its current (first)
            ' row is used.
            dbInfo = db.OpenRecordset("Info")
            dbPBSInfo = db.OpenRecordset("PBSInfo")
            dbBusInfo = db.OpenRecordset("BusInfo")

            dbProdCsgn = db.OpenRecordset("ProdCsgn")
            ' With the "Part" index set, Seek can take both a part and an area as key values.
            dbProdCsgn.Index = "Part"

            ' The base query keeps only parts that sort above ".". Each non-blank option adds an
            ' equality filter with single quotes doubled so the literal stays intact.
            sSQL = "Select * from Product where Part  >'.'"

            If Trim(getO(orderO, 1, "PrefSupp")) > "" Then
                sSQL += " and PrefSupp = '" & Trim(getO(orderO, 1, "PrefSupp")).Replace("'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "PrefSupp2")) > "" Then
                sSQL += " and PrefSupp2 = '" & Trim(getO(orderO, 1, "PrefSupp2")).Replace("'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                sSQL += " and GrpCode = '" & Trim(getO(orderO, 1, "GrpCode")).Replace("'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                sSQL += " and SubGroup = '" & Trim(getO(orderO, 1, "SubGroup")).Replace("'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Brand")) > "" Then
                sSQL += " and Brand = '" & Trim(getO(orderO, 1, "Brand")).Replace("'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Category")) > "" Then
                sSQL += " and Category = '" & Trim(getO(orderO, 1, "Category")).Replace("'", "''") & "'"
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then
                sSQL = sSQL & " and active = true  "
            End If

            sSQL += " Order by Part"

            sSQL = setDBOpenString(sSQL, DBLocation)

            Dim dbResult As Dao.Recordset
            dbResult = db.OpenRecordset(sSQL)

            Dim dInStk As Double = 0
            Dim dOnOrdQty As Double = 0
            Dim dMinLvl As Double = 0
            Dim dMaxLvl As Double = 0

            Dim dOrderQty As Double = 0
            Dim dBOQty As Double = 0
            Dim dCOQty As Double = 0
            Dim dSOQty As Double = 0

            Dim dInStkTo As Double = 0
            Dim dOnOrdQtyTo As Double = 0
            Dim dMinLvlTo As Double = 0
            Dim dMaxLvlTo As Double = 0

            Dim dOrderQtyTo As Double = 0
            Dim dBOQtyTo As Double = 0
            Dim dCOQtyTo As Double = 0
            Dim dSOQtyTo As Double = 0

            Dim dToBuy As Double = 0
            Dim iGnerateType As Integer = 0
            Dim iRecCnt As Integer
            Dim iRecPrinted As Integer
            Dim iIncr As Integer = 0
            Dim iResult As Integer = 0
            Dim sPicFile As String
            Dim sPicFile200 As String
            Dim sSubstituteParts As String

            Dim sw As New Stopwatch
            sw.Start()

            'stuff result into the array
            arFld(0) = dbResult.RecordCount
            arRec(0) = Join(arFld, "~_")

            ' When no product matches, the output is just the header record.
            If dbResult.RecordCount > 0 Then
                Dim bAddToParts As Boolean = False
                dbResult.MoveLast()
                arFld(0) = dbResult.RecordCount
                arRec(0) = Join(arFld, "~_")
                dbResult.MoveFirst()


                While Not dbResult.EOF
                    bAddToParts = True


                    ' dToBuy is reset for each part so a previous part's quantity can't be emitted
                    ' again. Parts with no row in either area are excluded through bAddToParts
                    ' instead.
                    dToBuy = 0
                    If dbResult.Fields("Part").Value = "AAP2693" Then
                        Dim sTemp As String = ""
                    End If

                    'Fill in From values
                    dbProdCsgn.Seek("=", Trim(dbResult.Fields("Part").Value & ""), fromArea)

                    If Not dbProdCsgn.NoMatch Then
                        dInStk = Val(dbProdCsgn.Fields("InStkQty").Value & "") - Val(dbProdCsgn.Fields("JCOrdQty").Value & "")
                        dMinLvl = Val(dbProdCsgn.Fields("MinLvlQty").Value & "")
                        dMaxLvl = Val(dbProdCsgn.Fields("MaxLvlQty").Value & "")
                        dCOQty = Val(dbProdCsgn.Fields("CustOrdQty").Value & "")
                        dBOQty = Val(dbProdCsgn.Fields("BkOrdQty").Value & "")
                        dSOQty = Val(dbProdCsgn.Fields("SuppOrdQty").Value & "")

                        If dInStk < 0 Then dInStk = 0
                    Else
                        bAddToParts = False
                    End If

                    'Fill in To values
                    dbProdCsgn.Seek("=", Trim(dbResult.Fields("Part").Value & ""), toArea)
                    If Not dbProdCsgn.NoMatch Then
                        dInStkTo = Val(dbProdCsgn.Fields("InStkQty").Value & "")
                        dMinLvlTo = Val(dbProdCsgn.Fields("MinLvlQty").Value & "")
                        dMaxLvlTo = Val(dbProdCsgn.Fields("MaxLvlQty").Value & "")
                        dCOQtyTo = Val(dbProdCsgn.Fields("CustOrdQty").Value & "") + Val(dbProdCsgn.Fields("JCOrdQty").Value & "")
                        dBOQtyTo = Val(dbProdCsgn.Fields("BkOrdQty").Value & "")
                        dSOQtyTo = Val(dbProdCsgn.Fields("SuppOrdQty").Value & "")

                        If dInStkTo < 0 Then dInStkTo = 0
                        If dSOQtyTo < 0 Then dSOQtyTo = 0
                    Else
                        bAddToParts = False
                    End If

                    ' Each to-area back-order, customer-order and supplier-order quantity is
                    ' zeroed when it is negative or when its Adjust option is off, so it drops out
                    ' of the formulas below.
                    If dBOQtyTo < 0 Or Not fnTrue(getO(orderO, 1, "AdjustBO")) Then dBOQtyTo = 0
                    If dCOQtyTo < 0 Or Not fnTrue(getO(orderO, 1, "AdjustCO")) Then dCOQtyTo = 0
                    If dSOQtyTo < 0 Or Not fnTrue(getO(orderO, 1, "AdjustSO")) Then dSOQtyTo = 0

                    If bAddToParts Then
                        ' When ROBelow is set, sngAngle raises the trigger threshold by one unit.
                        Dim sngAngle As Single = 0
                        If dbInfo.Fields("ROBelow").Value = True Then
                            sngAngle = 1
                        Else
                            sngAngle = 0 'Have Red Ochre above
                        End If
                        ' Type 1 triggers against the to-area minimum. Because And binds tighter
                        ' than Or, dInStkTo < 0 triggers on its own. Example: MinTo 10, CO 2, BO
                        ' 0, InStkTo 5, SO 3, angle 0 gives 12 > 0 and 5 < 12, and UpToMin gives
                        ' 10 - (5 - 2 - 0 + 3) = 4.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 1 Then
                            If dMinLvlTo + dCOQtyTo + dBOQtyTo > 0 And dInStkTo < (dMinLvlTo + dCOQtyTo + dBOQtyTo + sngAngle) Or dInStkTo < 0 Then

                                If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                    dToBuy = dMinLvlTo - (dInStkTo - dCOQtyTo - dBOQtyTo + dSOQtyTo)
                                End If

                                ' If both UpToMin and UpToMax are on, UpToMax overwrites the
                                ' other. If neither is on, dToBuy stays 0 and the part is left
                                ' out.
                                If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                    dToBuy = dMaxLvlTo - (dInStkTo - dCOQtyTo - dBOQtyTo + dSOQtyTo)
                                End If

                                ' StockedOnly caps the quantity at what the from-area has, so with
                                ' dInStk 3 and dToBuy 4 the result is 3.
                                If fnTrue(getO(orderO, 1, "StockedOnly")) Then
                                    If dInStk < dToBuy Then dToBuy = dInStk
                                End If

                            End If
                        End If
                        ' Type 2 uses the same formulas as type 1, but triggers when to-area stock
                        ' is below max plus demand.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 2 Then
                            If dMaxLvlTo + dCOQtyTo + dBOQtyTo > 0 And dInStkTo < (dMaxLvlTo + dCOQtyTo + dBOQtyTo + sngAngle) Or dInStkTo < 0 Then

                                If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                    dToBuy = dMinLvlTo - (dInStkTo - dCOQtyTo - dBOQtyTo + dSOQtyTo)
                                End If

                                If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                    dToBuy = dMaxLvlTo - (dInStkTo - dCOQtyTo - dBOQtyTo + dSOQtyTo)
                                End If

                                If fnTrue(getO(orderO, 1, "StockedOnly")) Then
                                    If dInStk < dToBuy Then dToBuy = dInStk
                                End If
                            End If
                        End If
                        ' Type 4 reports the from-area's excess over its own maximum and ignores
                        ' the to-area and the Up-To options. Example: InStk 30 and Max 20 give 10.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 4 Then
                            If dMaxLvl > 0 And dInStk > dMaxLvl Then dToBuy = dInStk - dMaxLvl
                        End If


                        ' Only positive quantities are emitted. The loop stops once 1000 rows are
                        ' stored, so arRec's bound is never passed.
                        If dToBuy > 0 Then

                            If iResult > 999 Then
                                Exit While
                            End If
                            iResult = iResult + 1

                            arFld(0) = iResult
                            arFld(1) = Trim(dbResult.Fields("Part").Value & "")
                            arFld(2) = Trim(dbResult.Fields("Descr").Value & "")
                            ' "#####0" rounds to a whole number with no thousands separator.
                            arFld(3) = Format(dInStk, "#####0")
                            arFld(4) = Format(dInStkTo, "#####0")
                            arFld(5) = Format(dToBuy, "#####0")

                            arRec(iResult) = Join(arFld, "~_")
                        End If


                    End If

                    dbResult.MoveNext()
                End While
            End If
            sw.Stop()

            ' Cuts arRec back to the rows actually filled, so the join produces no empty trailing
            ' records.
            ReDim Preserve arRec(iResult)
            sResult = Join(arRec, "~|")

            ' Recordsets are closed before the database on success. On failure only closeDB(db)
            ' runs.
            dbInfo.Close()
            dbPBSInfo.Close()
            dbBusInfo.Close()
            dbProdCsgn.Close()
            dbResult.Close()
            db.Close()

            Return sResult

        Catch ex As Exception

            ' The failure is logged with the class and method name, and the message is returned
            ' prefixed with "!" for the caller to detect.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(db)

            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Validates a formula by building a one-row table whose columns take the types of the
    ''' referenced fields, then compiling the formula without running it. Returns "Success", or "!"
    ''' plus an error message.
    ''' </summary>
    Friend Function checkFormula(sValue As String, dbLocation As String) As String
        ' Input arrives with "^" standing for "&" and "`" for "<", and both are restored before
        ' parsing.
        sValue = sValue.Replace("^", "&")
        sValue = sValue.Replace("`", "<")

        Dim dt As New DataTable
        dt.TableName = "CheckFormula"
        Dim strError As String = ""

        Dim dcType = System.Type.GetType("System.Decimal")
        Dim doubType = System.Type.GetType("System.Double")
        Dim sngType = System.Type.GetType("System.Single")
        Dim intType = System.Type.GetType("System.Integer")
        Dim datetype = System.Type.GetType("System.DateTime")
        Dim strtype = System.Type.GetType("System.String")
        Dim boolType = System.Type.GetType("System.Booelean")

        ' After splitting on "{", ar(0) is the text before the first reference and every later
        ' piece begins with a reference up to "}". A formula without braces skips all checks and
        ' returns "Success".
        Dim ar() As String = sValue.Split("{")
        Dim sDataField As String = ""
        Dim sResult As String = sValue
        Try
            If ar.Length > 1 Then
                For i As Integer = 1 To ar.Length - 1
                    sDataField = ar(i).Split("}")(0)
                    If InStr(sDataField, ".") = 0 Then
                        strError = "Data Fields require {Table.Field} syntax."
                        Return strError
                    End If

                    ' Only the first two dot-separated parts are used, as table and field.
                    Dim sTable As String = sDataField.Split(".")(0)
                    Dim sField As String = sDataField.Split(".")(1)

                    Dim ds As DataSet
                    ' The alias joins table and field without brackets, so {Product.Price} is
                    ' fetched as "Price as ProductPrice".
                    Dim sFieldToGet As String = sField & " as " & (sTable & sField).Replace("[", "").Replace("]", "")
                    If InStr(LCase(sTable), "info") > 0 Then
                        ds = GetPBSData("Select top 1 " & sFieldToGet & " from " & sTable, "CheckFormula", dbLocation, "", 0, False, "", "", False, "")
                    Else
                        ds = GetPBSData("Select top 1 " & sFieldToGet & " from " & sTable, "CheckFormula", dbLocation, "", 0, False, "", "", False, "")
                    End If
                    ' GetPBSData reports failure through a DataSetName starting with "!", and that
                    ' text is returned as-is.
                    If Mid(ds.DataSetName, 1, 1) = "!" Then
                        strError = ds.DataSetName
                        Return strError
                    End If
                    ' The table name in the column is replaced by "CheckFormula", giving
                    ' CheckFormulaPrice. A field referenced twice is skipped, so it yields only
                    ' one column.
                    If dt.Columns.Contains(ds.Tables(0).Columns(0).ColumnName.Replace(sTable, dt.TableName)) Then
                        Continue For
                    End If

                    dt.Columns.Add(ds.Tables(0).Columns(0).ColumnName.Replace(sTable, dt.TableName), ds.Tables(0).Columns(0).DataType)
                    ' Rewrites every occurrence of the table name and drops dots and brackets, so
                    ' {Product.Price} becomes {CheckFormulaPrice}, matching the column name.
                    sResult = sResult.Replace(sTable, dt.TableName).Replace(".", "").Replace("[", "").Replace("]", "")
                Next

                ' A single DBNull row gives the generated loop a row to run over.
                Dim dc As System.Data.DataRow = Nothing
                dc = dt.NewRow()
                dc(0) = DBNull.Value
                dt.Rows.Add(dc)

                ' The formula goes on column 0, and checkOnly = True makes generateDTFormula
                ' compile without invoking.
                dt.Columns(0).ExtendedProperties.Add("Formula", sResult)
                dt = generateDTFormula(dt, True)
                ' A compile failure comes back as a "!" table name and is rethrown, so the Catch
                ' returns "!" plus the message.
                If Mid(dt.TableName, 1, 1) = "!" Then
                    Throw New ArgumentException("!Error in formula: " & dt.TableName.Replace("!", ""))
                End If
            End If

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Generates a VB function that loops every row and column of dt and assigns each column that
    ''' has a Formula extended property. It compiles the function in memory and, unless checkOnly,
    ''' invokes it on dt by reflection and returns the resulting table.
    ''' </summary>
    Friend Function generateDTFormula(dt As DataTable, checkOnly As Boolean) As DataTable
        Dim dcType = System.Type.GetType("System.Decimal")
        Dim doubType = System.Type.GetType("System.Double")
        Dim sngType = System.Type.GetType("System.Single")
        Dim intType = System.Type.GetType("System.Integer")
        Dim datetype = System.Type.GetType("System.DateTime")
        Dim strtype = System.Type.GetType("System.String")
        Dim boolType = System.Type.GetType("System.Boolean")

        Dim sTab As String = Space(4) 'Tab
        Dim sFunction As String = ""
        Dim sFormula As String
        Dim i As Integer

        Dim sw As New Stopwatch
        Dim sw1 As New Stopwatch
        sw1.Start()


        ' The VB CodeDom provider compiles to an in-memory library referencing System,
        ' System.Data, System.Xml and Microsoft.VisualBasic.
        Dim cpdom As CodeDomProvider = CodeDomProvider.CreateProvider("VB")

        Dim cplparms As New System.CodeDom.Compiler.CompilerParameters

        cplparms.GenerateInMemory = True
        cplparms.GenerateExecutable = False

        cplparms.ReferencedAssemblies.Add("System.dll")
        cplparms.ReferencedAssemblies.Add("System.Data.dll")
        cplparms.ReferencedAssemblies.Add("System.Xml.dll")

        cplparms.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

        ' The generated function has two nested loops, with one "If cl = n Then" block per formula
        ' column.
        Dim sCode As New System.Text.StringBuilder("")
        sCode.Append("Function dtFormulas(dt As DataTable) As DataTable" & vbCrLf)
        sCode.Append("Dim rw As Integer" & vbCrLf)
        sCode.Append("Dim cl As Integer" & vbCrLf)
        sCode.Append("For rw = 0 To dt.Rows.Count - 1" & vbCrLf)
        sCode.Append(sTab & "For cl = 0 To dt.Columns.Count - 1" & vbCrLf)
        Dim IncludeElse As Boolean

        For iCol As Integer = 0 To dt.Columns.Count - 1
            ' A missing Formula property is Nothing, and Nothing > "" is False, so such columns
            ' get no block.
            If dt.Columns(iCol).ExtendedProperties("Formula") > "" Then
                sFormula = dt.Columns(iCol).ExtendedProperties("Formula")

                Dim sDataField As String = ""
                Dim sFieldName As String = ""
                Dim sResult As String = sFormula
                Dim aDataFields() As String = sResult.Split("{")
                If aDataFields.Length > 1 Then
                    For j As Integer = 1 To aDataFields.Length - 1
                        sFieldName = aDataFields(j).Split("}")(0)

                        sDataField = sFieldName
                        ' A reference stripped of dots, parentheses and brackets must name a
                        ' column of dt. Numeric types are wrapped in Val(... & ""), dates are
                        ' concatenated with "", strings are trimmed, and booleans are used
                        ' directly. Other types leave the {...} text in place. Example:
                        ' {CheckFormulaPrice} becomes Val(dt.Rows(rw)("CheckFormulaPrice") & "").
                        sDataField = sFieldName.Replace(".", "").Replace("(", "").Replace(")", "").Replace("[", "").Replace("]", "")
                        If dt.Columns(sDataField).DataType = doubType Or dt.Columns(sDataField).DataType = sngType Or dt.Columns(sDataField).DataType = dcType Or dt.Columns(sDataField).DataType = intType Then
                            sResult = sResult.Replace("{" & sFieldName & "}", "Val(dt.Rows(rw)(""" & sDataField & """) & """")")
                        ElseIf dt.Columns(sDataField).DataType = datetype Then
                            sResult = sResult.Replace("{" & sFieldName & "}", "(dt.Rows(rw)(""" & sDataField & """) & """")")
                        ElseIf dt.Columns(sDataField).DataType = boolType Then
                            sResult = sResult.Replace("{" & sFieldName & "}", "dt.Rows(rw)(""" & sDataField & """)")
                        ElseIf dt.Columns(sDataField).DataType = strtype Then
                            sResult = sResult.Replace("{" & sFieldName & "}", "Trim(dt.Rows(rw)(""" & sDataField & """) & """")")
                        End If
                    Next
                End If
                Dim sSetFieldValue As String = sResult

                Dim iPos As Integer = 0
                Dim strResult As String
                strResult = sSetFieldValue
                ' Lowercases the words if, then, else, trim( and val( in place, so the
                ' case-sensitive Replace calls below find them. Mid assignment keeps the string
                ' length.
                For iPos = 1 To Len(strResult)
                    If LCase(Mid(strResult, iPos, 3)) = "if " Then Mid(strResult, iPos, 3) = "if " Else If LCase(Mid(strResult, iPos, 4)) = "then" Then Mid(strResult, iPos, 4) = "then" Else If LCase(Mid(strResult, iPos, 4)) = "else" Then Mid(strResult, iPos, 4) = "else"
                    If LCase(Mid(strResult, iPos, 5)) = "trim(" Then Mid(strResult, iPos, 5) = "trim(" Else If LCase(Mid(strResult, iPos, 4)) = "val(" Then Mid(strResult, iPos, 4) = "val("
                Next iPos

                'Determine if dt data or calc field
                If InStr(LCase(sResult), "if ") > 0 Then

                    strResult = strResult.Replace(vbCrLf, " ")

                    ' Runs of spaces are collapsed so the fixed patterns below match.
                    Do While InStr(strResult, "  ") > 0
                        strResult = strResult.Replace("  ", " ")
                    Loop

                    strResult = strResult.Replace("then", "then dt.rows(rw)(cl) =").Replace("else", "else dt.rows(rw)(cl) =")
                    strResult = strResult.Replace("  ", " ")

                    strResult = strResult.Replace("dt.rows(rw)(cl) = if ", " if ")

                    strResult = strResult.Replace("then val", "then dt.rows(rw)(cl) = val")
                    strResult = strResult.Replace("then trim", "then dt.rows(rw)(cl) = trim")
                Else
                    ' A formula without "if " becomes one assignment to the current cell.
                    strResult = "dt.rows(rw)(cl) = " & sResult
                End If

                ' Str adds a leading space for positive numbers, and Trim removes it.
                sCode.Append(sTab & sTab & "If cl = " & Trim(Str(iCol)) & " Then " & vbCrLf)
                sCode.Append(sTab & sTab & sTab & strResult & vbCrLf)
                sCode.Append(sTab & sTab & "End If" & vbCrLf)
            End If

        Next


        sCode.Append(sTab & "Next cl" & vbCrLf)
        sCode.Append("Next rw" & vbCrLf)
        sCode.Append("Return dt" & vbCrLf)
        sCode.Append("End Function" & vbCrLf)

        sFunction = sCode.ToString

        ' ucaseSQL uppercases the quoted column names too. That still works because DataTable
        ' column lookup by name falls back to a case-insensitive match.
        sFunction = ucaseSQL(sFunction)

        IncludeElse = False
        If IncludeElse Then
        Else
            Dim sFunctionforCompile As String

            ' The generated function is wrapped in class ReportFunctions.EvalRunTime, the name
            ' CreateInstance uses below.
            sFunctionforCompile = buildFunctionWrapper(sFunction)

            Dim cr As System.CodeDom.Compiler.CompilerResults
            cr = cpdom.CompileAssemblyFromSource(cplparms, sFunctionforCompile)
            Dim asm As [Assembly]
            Dim obj As Object = Nothing
            Dim mi As MethodInfo = Nothing

            ' With checkOnly, a clean compile leaves dt unchanged. Otherwise an instance of the
            ' class is created, dtFormulas is invoked with dt, and its return replaces dt.
            If cr.Errors.Count = 0 Then

                If Not checkOnly Then
                    asm = cr.CompiledAssembly
                    obj = asm.CreateInstance("ReportFunctions.EvalRunTime")
                    Dim t As Type = obj.GetType()
                    mi = t.GetMethod("dtFormulas")

                    Dim dtToSend() As DataTable = {dt}
                    sw.Start()
                    dt = mi.Invoke(obj, dtToSend)
                    sw.Stop()
                    sw1.Stop()

                    sw.Start()

                    sw.Stop()

                End If

            Else
                ' Compiler error details are not returned, only this fixed "!" table name.
                dt.TableName = "!Syntax Error."

                sw.Start()

                sw.Stop()
            End If
        End If
        ' The result is also kept in the dtThreadResult field, which is shared by every call on
        ' this instance.
        dtThreadResult = dt
        Return dtThreadResult
    End Function
    ''' <summary>
    ''' Walks the text one character at a time. A single or double quote flips literal mode and is
    ''' copied as-is, and characters inside a literal are uppercased. Example: select 'abc' from x
    ''' becomes select 'ABC' from x. Either quote kind flips the mode, so an apostrophe inside
    ''' double quotes also flips it.
    ''' </summary>
    Public Function ucaseSQL(sqlString As String) As String
        Dim sResult As String = ""
        Dim sChar As String = ""
        Dim iPos As Integer
        Dim bLiteral As Boolean = False

        For iPos = 1 To Len(sqlString)
            sChar = Mid(sqlString, iPos, 1)
            If sChar = Chr(34) Or sChar = "'" Then
                If Not bLiteral Then
                    bLiteral = True
                Else
                    bLiteral = False
                End If
            Else
                If bLiteral Then
                    sChar = UCase(sChar)
                End If
            End If
            sResult += sChar
        Next iPos

        Return sResult
    End Function

    ''' <summary>
    ''' Adds the imports, namespace and class around the function source. Because the function isn't
    ''' Shared, callers must create an instance before invoking it.
    ''' </summary>
    Friend Function buildFunctionWrapper(sFunction As String) As String
        Dim sTab As String = ""
        Dim sCode As New System.Text.StringBuilder("")

        sCode.Append("Imports System" & vbCrLf)
        sCode.Append("Imports System.Xml" & vbCrLf)
        sCode.Append("Imports System.Data" & vbCrLf)
        sCode.Append("Imports Microsoft.VisualBasic" & vbCrLf)
        sCode.Append("Namespace ReportFunctions" & vbCrLf)
        sCode.Append("Class EvalRunTime " & vbCrLf)


        sCode.Append(sFunction & vbCrLf)

        sCode.Append("End Class " & vbCrLf)
        sCode.Append("End Namespace" & vbCrLf)

        Return sCode.ToString
    End Function

#End Region

#Region "UI Search"
#End Region

End Class
