' Builds branch transfer suggestions from stock levels in an Access database, and compiles user
' formulas into code at run time. GenerateBTMinMaxLevels opens PBS.Mdb, filters products by the
' order options and compares each product's consignment rows for the sending and receiving areas.
' It returns part, description, both quantities and a suggested quantity as one delimited string.
' checkFormula resolves each {Table.Field} in a formula to a typed column and hands the table to
' generateDTFormula. That method turns the formula into a VB function, wraps it with
' buildFunctionWrapper, uppercases quoted text with ucaseSQL and compiles it in memory. Errors
' from both paths come back with a leading "!".
Imports System.Math
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Security.Permissions
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio


    ''' <summary>
    ''' orderO carries the options read through getO from slot 1: filters, GenerateType,
    ''' UpToMin/UpToMax, StockedOnly and the Adjust flags. The result is a header row followed by up
    ''' to 1000 product rows, or "!" and an exception message.
    ''' </summary>
    Private Function GenerateBTMinMaxLevels(ByVal orderO() As String, ByVal fromArea As String, ByVal toArea As String, ByVal DBLocation As String) As String
        Dim strResult As String = ""
        Dim tblPBSinfo As Recordset
        Dim rs As Recordset
        Dim dbX As Database = Nothing
        Dim picLocation As String
        Try
            picLocation = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' DBLocation is normalized to a folder ending in a backslash: "." and "./a/b" resolve
            ' against the site folder, "x.y" becomes x\y, and empty falls back to c:\pbsvb.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And Not InStr(DBLocation, "\") > 0 Then
                If Not InStr(DBLocation, ".") > 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            dbX = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' Slot 0 holds the header and slots 1 to 1000 hold product rows, matching the 1000-row
            ' cap in the loop.
            Dim arrProds(1000) As Object
            Dim arrLine(6) As Object
            arrLine(0) = "recordcount"
            arrLine(1) = "part"
            arrLine(2) = "description"
            arrLine(3) = "fromareaqty"
            arrLine(4) = "toareaqty"
            arrLine(5) = "orderqty"
            ' The header is built now so that a query with no rows still returns a valid header
            ' row.
            arrProds(0) = String.Join("~_", arrLine)
            Dim sSQL As String = ""

            rs = dbX.OpenRecordset("Info")
            tblPBSinfo = dbX.OpenRecordset("PBSInfo")
            Dim busInfo As Recordset = dbX.OpenRecordset("BusInfo")
            Dim ProdCsgn As Recordset = dbX.OpenRecordset("ProdCsgn")


            ' Seek works only on a table-type recordset with its Index set; every Seek below
            ' passes a part and an area, so this index is keyed on both.
            ProdCsgn.Index = "Part"
            ' Part > '.' drops products with empty or Null part codes. Each optional filter adds
            ' an equality test, with single quotes doubled so the value stays inside its literal.
            sSQL = "Select * from Product where Part  >'.'"
            If Trim(getO(orderO, 1, "PrefSupp")) > "" Then sSQL = sSQL & " and PrefSupp = '" & Trim(getO(orderO, 1, "PrefSupp")).Replace("'", "''") & "'"
            If Trim(getO(orderO, 1, "PrefSupp2")) > "" Then sSQL = sSQL & " and PrefSupp2 = '" & Trim(getO(orderO, 1, "PrefSupp2")).Replace("'", "''") & "'"
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then sSQL = sSQL & " and GrpCode = '" & Trim(getO(orderO, 1, "GrpCode")).Replace("'", "''") & "'"
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then sSQL = sSQL & " and SubGroup = '" & Trim(getO(orderO, 1, "SubGroup")).Replace("'", "''") & "'"
            If Trim(getO(orderO, 1, "Brand")) > "" Then sSQL = sSQL & " and Brand = '" & Trim(getO(orderO, 1, "Brand")).Replace("'", "''") & "'"
            If Trim(getO(orderO, 1, "Category")) > "" Then sSQL = sSQL & " and Category = '" & Trim(getO(orderO, 1, "Category")).Replace("'", "''") & "'"
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then sSQL = sSQL & " and active = true  "
            sSQL = sSQL & " Order by Part"
            sSQL = setDBOpenString(sSQL, DBLocation)
            Dim tblProdsStk As Recordset = dbX.OpenRecordset(sSQL)
            Dim fromAreaINSTkQty As Double = 0
            Dim ToAreaMinLevel As Double = 0
            Dim ToAreaMaxLevel As Double = 0
            Dim fromAreaCustOrdQty As Double = 0
            Dim toAreaCustOrdQty As Double = 0
            Dim fromAreaSuppOrdQty As Double = 0
            Dim ToAreaInStkQty As Double = 0
            Dim ToAreaMinLvlQty As Double = 0
            Dim ToAreaMaxLvlQty As Double = 0
            Dim spForUpdate As Double = 0
            Dim bkForUpdate As Double = 0
            Dim ToAreaSuppOrdQty As Double = 0
            Dim GenQty As Double = 0
            Dim intCount As Integer = 0
            Dim tSW As New Stopwatch
            Dim lookOK As Boolean
            Dim picName As String
            Dim ROBelow As Single
            tSW.Start()
            ' At this point RecordCount only counts rows visited so far; it is overwritten after
            ' MoveLast below.
            arrLine(0) = tblProdsStk.RecordCount
            arrProds(0) = String.Join("~_", arrLine)

            If tblProdsStk.RecordCount > 0 Then
                ' MoveLast makes RecordCount the full total, which stays in the header's first
                ' field. Later rows reuse arrLine, but arrProds(0) is already joined, so the
                ' header reports products matched, not rows emitted.
                tblProdsStk.MoveLast()
                arrLine(0) = tblProdsStk.RecordCount
                arrProds(0) = String.Join("~_", arrLine)
                tblProdsStk.MoveFirst()
                lookOK = False
                Do While Not tblProdsStk.EOF()
                    lookOK = True
                    GenQty = 0
                    If tblProdsStk.Fields("Part").Value = "AAP2693" Then
                        picName = ""
                    End If
                    ' Sending branch row. Available stock is InStkQty minus JCOrdQty, floored at
                    ' 0. Despite their names, ToAreaMinLevel and ToAreaMaxLevel come from this
                    ' fromArea row and are used only by GenerateType 4.
                    ProdCsgn.Seek("=", Trim(tblProdsStk.Fields("Part").Value & ""), fromArea)
                    If Not ProdCsgn.NoMatch Then
                        fromAreaINSTkQty = Val(ProdCsgn.Fields("InStkQty").Value & "") - Val(ProdCsgn.Fields("JCOrdQty").Value & "")
                        ToAreaMinLevel = Val(ProdCsgn.Fields("MinLvlQty").Value & "")
                        ToAreaMaxLevel = Val(ProdCsgn.Fields("MaxLvlQty").Value & "")
                        toAreaCustOrdQty = Val(ProdCsgn.Fields("CustOrdQty").Value & "")
                        fromAreaCustOrdQty = Val(ProdCsgn.Fields("BkOrdQty").Value & "")
                        fromAreaSuppOrdQty = Val(ProdCsgn.Fields("SuppOrdQty").Value & "")
                        If fromAreaINSTkQty < 0 Then
                            fromAreaINSTkQty = 0
                        End If
                    Else
                        ' A missing row on either side skips the product. Quantity variables are
                        ' not reset per product, but they are used only when both seeks matched,
                        ' and a match reassigns all of them.
                        lookOK = False
                    End If
                    ' Receiving branch row: bkForUpdate is CustOrdQty plus JCOrdQty, spForUpdate
                    ' is BkOrdQty, and stock and SuppOrdQty are floored at 0.
                    ProdCsgn.Seek("=", Trim(tblProdsStk.Fields("Part").Value & ""), toArea)
                    If Not ProdCsgn.NoMatch Then
                        ToAreaInStkQty = Val(ProdCsgn.Fields("InStkQty").Value & "")
                        ToAreaMinLvlQty = Val(ProdCsgn.Fields("MinLvlQty").Value & "")
                        ToAreaMaxLvlQty = Val(ProdCsgn.Fields("MaxLvlQty").Value & "")
                        bkForUpdate = Val(ProdCsgn.Fields("CustOrdQty").Value & "") + Val(ProdCsgn.Fields("JCOrdQty").Value & "")
                        spForUpdate = Val(ProdCsgn.Fields("BkOrdQty").Value & "")
                        ToAreaSuppOrdQty = Val(ProdCsgn.Fields("SuppOrdQty").Value & "")

                        If ToAreaInStkQty < 0 Then
                            ToAreaInStkQty = 0
                        End If

                        If ToAreaSuppOrdQty < 0 Then
                            ToAreaSuppOrdQty = 0
                        End If

                    Else
                        lookOK = False
                    End If
                    ' Each adjustment counts only when its flag is on and its value is not
                    ' negative: AdjustBO for BkOrdQty, AdjustCO for CustOrdQty plus JCOrdQty,
                    ' AdjustSO for SuppOrdQty.
                    If spForUpdate < 0 Or fnTrue(getO(orderO, 1, "AdjustBO")) = False Then
                        spForUpdate = 0
                    End If

                    If bkForUpdate < 0 Or fnTrue(getO(orderO, 1, "AdjustCO")) = False Then
                        bkForUpdate = 0
                    End If

                    If ToAreaSuppOrdQty < 0 Or fnTrue(getO(orderO, 1, "AdjustSO")) = False Then
                        ToAreaSuppOrdQty = 0
                    End If

                    If lookOK Then

                        ROBelow = 0
                        ' ROBelow from the Info table's current row raises the trigger threshold
                        ' by one, so stock equal to the level also triggers. Example: min 5, stock
                        ' 5: with ROBelow off, 5 < 5 is false; with it on, 5 < 6 is true.
                        If rs.Fields("ROBelow").Value = True Then
                            ROBelow = 1
                        Else
                            ROBelow = 0
                        End If
                        ' GenerateType 1 triggers on the receiving min level plus adjustments. And
                        ' binds tighter than Or, so the test reads (level > 0 And stock <
                        ' threshold) Or stock < 0.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 1 Then
                            If (ToAreaMinLvlQty + bkForUpdate + spForUpdate > 0 And (ToAreaInStkQty) < ToAreaMinLvlQty + bkForUpdate + spForUpdate + ROBelow Or (ToAreaInStkQty) < 0) Then
                                If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                    ' Shortfall is target minus net position (stock less
                                    ' backorders plus on order). Example: min 10, max 20, stock 4,
                                    ' bkForUpdate 2, spForUpdate 0, on order 3 gives net 5, so
                                    ' UpToMin gives 5 and UpToMax gives 15. With both flags set
                                    ' UpToMax wins because it runs last; with neither, GenQty
                                    ' stays 0.
                                    GenQty = ToAreaMinLvlQty - (ToAreaInStkQty - bkForUpdate - spForUpdate + ToAreaSuppOrdQty)
                                End If
                                If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                    GenQty = ToAreaMaxLvlQty - (ToAreaInStkQty - bkForUpdate - spForUpdate + ToAreaSuppOrdQty)
                                End If
                                ' StockedOnly caps the quantity at what the sending branch has
                                ' available; with 8 available, the 15 above becomes 8.
                                If fnTrue(getO(orderO, 1, "StockedOnly")) Then
                                    If fromAreaINSTkQty < GenQty Then
                                        GenQty = fromAreaINSTkQty
                                    End If
                                End If
                            End If
                        End If

                        ' GenerateType 2 works like type 1 but triggers on the max level instead
                        ' of the min level.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 2 Then
                            If (ToAreaMaxLvlQty + bkForUpdate + spForUpdate > 0 And (ToAreaInStkQty) < ToAreaMaxLvlQty + bkForUpdate + spForUpdate + ROBelow Or (ToAreaInStkQty) < 0) Then
                                If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                    GenQty = ToAreaMinLvlQty - (ToAreaInStkQty - bkForUpdate - spForUpdate + ToAreaSuppOrdQty)
                                End If
                                If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                    GenQty = ToAreaMaxLvlQty - (ToAreaInStkQty - bkForUpdate - spForUpdate + ToAreaSuppOrdQty)
                                End If
                                If fnTrue(getO(orderO, 1, "StockedOnly")) Then
                                    If fromAreaINSTkQty < GenQty Then
                                        GenQty = fromAreaINSTkQty
                                    End If
                                End If
                            End If
                        End If
                        ' GenerateType 4 sends the sending branch's surplus above its own max
                        ' level. Example: 30 available and a max of 20 give 10; a max of 0
                        ' disables it.
                        If fnVal(getO(orderO, 1, "GenerateType")) = 4 Then
                            If ToAreaMaxLevel > 0 And fromAreaINSTkQty > ToAreaMaxLevel Then
                                GenQty = fromAreaINSTkQty - ToAreaMaxLevel
                            End If
                        End If

                        ' Zero or negative quantities, and GenerateType values other than 1, 2 and
                        ' 4, emit no row.
                        If GenQty > 0 Then
                            ' Stops after 1000 rows, so index 1000 is the last one written; the
                            ' closing code after the loop still runs.
                            If intCount > 999 Then Exit Do

                            intCount = intCount + 1
                            arrLine(0) = intCount
                            arrLine(1) = Trim(tblProdsStk.Fields("Part").Value & "")
                            arrLine(2) = Trim(tblProdsStk.Fields("Descr").Value & "")
                            ' The "#####0" format rounds each quantity to a whole number.
                            arrLine(3) = Format(fromAreaINSTkQty, "#####0")
                            arrLine(4) = Format(ToAreaInStkQty, "#####0")
                            arrLine(5) = Format(GenQty, "#####0")
                            arrProds(intCount) = String.Join("~_", arrLine)



                        End If
                    End If
                    tblProdsStk.MoveNext()
                Loop
            End If
            tSW.Stop()
            ' Drops unused slots so the "~|" join adds no empty trailing rows.
            ReDim Preserve arrProds(intCount)

            strResult = String.Join("~|", arrProds)
            rs.Close()
            tblPBSinfo.Close()
            busInfo.Close()
            ProdCsgn.Close()
            tblProdsStk.Close()
            dbX.Close()
            GenerateBTMinMaxLevels = strResult

        Catch ex As Exception
            ' The error path closes only the database; the result is "!" plus the exception
            ' message.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(dbX)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Validates a formula containing {Table.Field} references without running it, and returns
    ''' "Success" or an error beginning with "!". Any "^" and "`" in the input are read as "&amp;"
    ''' and "&lt;".
    ''' </summary>
    Friend Function checkFormula(ByVal sValue As String, ByVal dbLocation As String) As String
        sValue = sValue.Replace("^", "&")
        sValue = sValue.Replace("`", "<")
        Dim dtFormula As New DataTable
        dtFormula.TableName = "CheckFormula"
        Dim decType As Type = Type.GetType("System.Decimal")
        Dim dblType As Type = Type.GetType("System.Double")
        Dim singleType As Type = Type.GetType("System.Single")
        Dim intType As Type = Type.GetType("System.Integer")
        Dim dtType As Type = Type.GetType("System.DateTime")
        Dim strType As Type = Type.GetType("System.String")
        Dim boolType As Type = Type.GetType("System.Booelean")
        Dim errString As String = ""
        ' Element 0 of the split is the text before the first reference, so the loop starts at 1
        ' and takes everything up to the next "}". A formula with no braces goes straight to
        ' "Success".
        Dim aryFormulas() As String = sValue.Split("{")
        Dim sFormula As String = "", newValue As String = sValue
        Try
            If aryFormulas.Length > 1 Then
                For i = 1 To aryFormulas.Length - 1
                    sFormula = aryFormulas(i).Split("}")(0)
                    ' A reference without a dot is rejected at once, before any database call.
                    If InStr(sFormula, ".") = 0 Then
                        errString = "Data Fields require {Table.Field} syntax."
                        Return errString
                    End If
                    Dim tblName As String = sFormula.Split(".")(0)
                    Dim colname As String = sFormula.Split(".")(1)
                    ' One row is fetched only to learn the field's data type. The alias joins
                    ' table name and field, so {Product.Price} gives ProductPrice.
                    Dim sSelect As String = quoteIdentifier(colname) & " as " & quoteIdentifier(tblName & colname)
                    Dim ds As DataSet
                    If InStr(LCase(tblName), "info") > 0 Then
                        ds = GetPBSData("Select top 1 " & sSelect & " from " & quoteIdentifier(tblName), "CheckFormula", dbLocation, "", 0, False, "", "", False, "")
                    Else
                        ds = GetPBSData("Select top 1 " & sSelect & " from " & quoteIdentifier(tblName), "CheckFormula", dbLocation, "", 0, False, "", "", False, "")
                    End If
                    ' GetPBSData reports failure through a DataSetName starting with "!", which is
                    ' returned as is.
                    If Mid(ds.DataSetName, 1, 1) = "!" Then
                        errString = ds.DataSetName
                        Return errString
                    End If
                    ' Swapping the table name for "CheckFormula" gives, for example,
                    ' CheckFormulaPrice. The formula text gets the same swap with dots and
                    ' brackets removed, so {Product.Price} becomes {CheckFormulaPrice}, which
                    ' generateDTFormula maps back to this column. A repeated reference adds no
                    ' second column.
                    If dtFormula.Columns.Contains(ds.Tables(0).Columns(0).ColumnName.Replace(tblName, dtFormula.TableName)) Then
                    Else
                        dtFormula.Columns.Add(ds.Tables(0).Columns(0).ColumnName.Replace(tblName, dtFormula.TableName), ds.Tables(0).Columns(0).DataType)
                        newValue = newValue.Replace(tblName, dtFormula.TableName).Replace(".", "").Replace("[", "").Replace("]", "")
                    End If
                Next
                ' One null row gives the generated loop something to iterate. The formula is
                ' attached to the first column, and generateDTFormula with checkOnly True only
                ' compiles it.
                Dim dr As DataRow = dtFormula.NewRow()
                dr(0) = DBNull.Value
                dtFormula.Rows.Add(dr)
                dtFormula.Columns(0).ExtendedProperties.Add("Formula", newValue)
                dtFormula = generateDTFormula(dtFormula, True)
                ' A compile failure comes back as a table name starting with "!", which is turned
                ' into an exception so the catch logs it and returns it with a "!" prefix.
                If Mid(dtFormula.TableName, 1, 1) = "!" Then
                    Throw New ArgumentException("!Error in formula: " & dtFormula.TableName.Replace("!", ""))
                End If
            End If
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Strips any brackets, trims and re-wraps the name, so " [Pro]duct " becomes "[Product]" and a
    ''' name cannot close its own brackets early.
    ''' </summary>
    Private Function quoteIdentifier(ByVal name As String) As String
        Return "[" & Trim(name.Replace("[", "").Replace("]", "")) & "]"
    End Function
    ''' <summary>
    ''' Builds VB source for a function dtFormulas that loops over every row and column. For each
    ''' column with a "Formula" extended property, it assigns the formula's result to that cell.
    ''' With checkOnly True the source is only compiled, and compile errors set the table name to
    ''' "!Syntax Error.".
    ''' </summary>
    Friend Function generateDTFormula(ByVal dt As DataTable, ByVal checkOnly As Boolean) As DataTable
        Dim decType As Type = Type.GetType("System.Decimal")
        Dim dblType As Type = Type.GetType("System.Double")
        Dim singleType As Type = Type.GetType("System.Single")
        Dim intType As Type = Type.GetType("System.Int32")
        Dim dtType As Type = Type.GetType("System.DateTime")
        Dim strType As Type = Type.GetType("System.String")
        Dim boolType As Type = Type.GetType("System.Boolean")
        Dim lineT As String = Space(4)
        Dim scriptString As String = ""
        Dim tSW As New Stopwatch
        Dim tSW2 As New Stopwatch
        tSW2.Start()
        Dim provider As System.CodeDom.Compiler.CodeDomProvider
        ' The referenced assemblies must cover the Imports that buildFunctionWrapper writes into
        ' the source.
        provider = CodeDom.Compiler.CodeDomProvider.CreateProvider("VB")
        Dim parameters As System.CodeDom.Compiler.CompilerParameters
        parameters = New System.CodeDom.Compiler.CompilerParameters
        parameters.GenerateInMemory = True
        parameters.GenerateExecutable = False
        parameters.ReferencedAssemblies.Add("System.dll")
        parameters.ReferencedAssemblies.Add("System.Data.dll")
        parameters.ReferencedAssemblies.Add("System.Xml.dll")
        parameters.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
        Dim oSB As New System.Text.StringBuilder("")
        oSB.Append("Function dtFormulas(dt As DataTable) As DataTable" & vbCrLf)
        oSB.Append("Dim rw As Integer" & vbCrLf)
        oSB.Append("Dim cl As Integer" & vbCrLf)
        oSB.Append("For rw = 0 To dt.Rows.Count - 1" & vbCrLf)
        oSB.Append(lineT & "For cl = 0 To dt.Columns.Count - 1" & vbCrLf)
        For col As Integer = 0 To dt.Columns.Count - 1
            ' A missing property reads as Nothing, which compares as empty, so columns without a
            ' formula get no branch.
            If dt.Columns(col).ExtendedProperties("Formula") > "" Then
                Dim oFormula As String = dt.Columns(col).ExtendedProperties("Formula")
                Dim newFormula As String
                Dim scol As String = ""
                Dim sCol2 As String = ""
                Dim aryFormulas() As String = oFormula.Split("{")
                If aryFormulas.Length > 1 Then
                    For i = 1 To aryFormulas.Length - 1
                        sCol2 = aryFormulas(i).Split("}")(0)
                        scol = sCol2
                        ' With dots, parentheses and brackets removed, the reference text must
                        ' equal a column name in dt.
                        scol = sCol2.Replace(".", "").Replace("(", "").Replace(")", "").Replace("[", "").Replace("]", "")
                        ' Placeholders become typed cell reads: numeric types go through Val,
                        ' dates and strings are concatenated with "" (strings are also trimmed),
                        ' and Booleans are read raw. Example: a Double column ProductPrice turns
                        ' {ProductPrice} into Val(dt.Rows(rw)("ProductPrice") & "").
                        If dt.Columns(scol).DataType = dblType Or dt.Columns(scol).DataType = singleType Or dt.Columns(scol).DataType = decType Or dt.Columns(scol).DataType = intType Then
                            oFormula = oFormula.Replace("{" & sCol2 & "}", "Val(dt.Rows(rw)(""" & scol & """) & """")")
                        Else
                            If dt.Columns(scol).DataType = dtType Then
                                oFormula = oFormula.Replace("{" & sCol2 & "}", "(dt.Rows(rw)(""" & scol & """) & """")")
                            Else
                                If dt.Columns(scol).DataType = boolType Then
                                    oFormula = oFormula.Replace("{" & sCol2 & "}", "dt.Rows(rw)(""" & scol & """)")
                                Else
                                    If dt.Columns(scol).DataType = strType Then
                                        oFormula = oFormula.Replace("{" & sCol2 & "}", "Trim(dt.Rows(rw)(""" & scol & """) & """")")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                newFormula = oFormula

                Dim i2 As Integer = 0
                ' The Mid assignment rewrites these keywords in place in lowercase, whatever their
                ' case, so the case-sensitive Replace calls below can find them.
                For i2 = 1 To Len(newFormula)
                    If Mid(LCase(newFormula), i2, 3) = "if " Then
                        Mid(newFormula, i2, 3) = "if "
                    End If
                    If Mid(LCase(newFormula), i2, 4) = "then" Then
                        Mid(newFormula, i2, 4) = "then"
                    End If
                    If Mid(LCase(newFormula), i2, 4) = "else" Then
                        Mid(newFormula, i2, 4) = "else"
                    End If
                    If Mid(LCase(newFormula), i2, 5) = "trim(" Then
                        Mid(newFormula, i2, 5) = "trim("
                    End If
                    If Mid(LCase(newFormula), i2, 4) = "val(" Then
                        Mid(newFormula, i2, 4) = "val("
                    End If
                Next
                ' Conditional formulas get an assignment after each then and else. Example: "if x
                ' > 1 then 5 else 6" becomes "if x > 1 then dt.rows(rw)(cl) = 5 else
                ' dt.rows(rw)(cl) = 6". Line breaks and double spaces are collapsed first so the
                ' text fits on one generated line.
                If InStr(LCase(oFormula), "if ") > 0 Then
                    newFormula = newFormula.Replace(vbCrLf, " ")
                    Do While InStr(newFormula, "  ") > 0
                        newFormula = newFormula.Replace("  ", " ")
                    Loop
                    newFormula = newFormula.Replace("then", "then dt.rows(rw)(cl) =").Replace("else", "else dt.rows(rw)(cl) =")
                    newFormula = newFormula.Replace("  ", " ")
                    ' Removes the assignment in front of a nested if, so "else if" chains stay
                    ' valid.
                    newFormula = newFormula.Replace("dt.rows(rw)(cl) = if ", " if ")
                    newFormula = newFormula.Replace("then val", "then dt.rows(rw)(cl) = val")
                    newFormula = newFormula.Replace("then trim", "then dt.rows(rw)(cl) = trim")
                Else
                    ' Any other formula is a plain expression assigned to the cell.
                    newFormula = "dt.rows(rw)(cl) = " & oFormula
                End If



                ' Each formula column gets its own branch, so cell cl is written only by the
                ' formula of column cl.
                oSB.Append(lineT & lineT & "If cl = " & Trim(Str(col)) & " Then " & vbCrLf)

                oSB.Append(lineT & lineT & lineT & newFormula & vbCrLf)

                oSB.Append(lineT & lineT & "End If" & vbCrLf)

            End If
        Next
        oSB.Append(lineT & "Next cl" & vbCrLf)
        oSB.Append("Next rw" & vbCrLf)
        oSB.Append("Return dt" & vbCrLf)
        oSB.Append("End Function" & vbCrLf)
        scriptString = oSB.ToString()
        ' Uppercases text inside quotes, which includes the column names in the generated cell
        ' reads.
        scriptString = ucaseSQL(scriptString)
        Dim singleThreaded As Boolean = False
        If singleThreaded = True Then
        Else
            ' The wrapper's namespace and class must match the "ReportFunctions.EvalRunTime" name
            ' passed to CreateInstance below.
            Dim sFunction As String = buildFunctionWrapper(scriptString)
            Dim result As CodeDom.Compiler.CompilerResults = provider.CompileAssemblyFromSource(parameters, sFunction)
            Dim objAsm As Object = Nothing
            Dim assemblyInstance As Object = Nothing
            Dim func As System.Reflection.MethodInfo = Nothing
            If result.Errors.Count = 0 Then
                If Not checkOnly Then
                    Dim [assembly] As System.Reflection.Assembly = result.CompiledAssembly
                    assemblyInstance = [assembly].CreateInstance("ReportFunctions.EvalRunTime")
                    Dim assemblyType As Type = assemblyInstance.GetType
                    func = assemblyType.GetMethod("dtFormulas")
                    Dim parArray() As DataTable = {dt}
                    tSW.Start()
                    ' The compiled function receives this same DataTable and returns it with the
                    ' formula cells filled in.
                    dt = func.Invoke(assemblyInstance, parArray)
                    tSW.Stop()
                    tSW2.Stop()
                    tSW.Start()
                    tSW.Stop()

                End If
            Else
                dt.TableName = "!Syntax Error."
                tSW.Start()
                tSW.Stop()

            End If
        End If

        ' The result is also kept in dtThreadResult, which is shared with other members of the
        ' class.
        dtThreadResult = dt
        Return dtThreadResult
    End Function
    ''' <summary>
    ''' Uppercases only the characters between quotes and keeps the rest as is. Either quote
    ''' character opens or closes the run, so a"b'c'd"e becomes a"B'c'D"e.
    ''' </summary>
    Public Function ucaseSQL(ByVal sqlString As String) As String
        Dim sRet As String = "", [cChar] As String = ""
        Dim quoteMode As Boolean = False
        For i = 1 To Len(sqlString)
            [cChar] = Mid(sqlString, i, 1)
            If [cChar] = """" Or [cChar] = "'" Then
                If Not quoteMode Then
                    quoteMode = True
                Else
                    quoteMode = False
                End If
            Else
                If quoteMode Then
                    [cChar] = UCase([cChar])
                End If
            End If
            sRet = sRet & [cChar]
        Next
        ucaseSQL = sRet

    End Function
    ''' <summary>
    ''' Places the function inside class EvalRunTime in namespace ReportFunctions, with the imports
    ''' the generated code needs for DataTable, Val and Trim.
    ''' </summary>
    Friend Function buildFunctionWrapper(ByVal sFunction As String) As String


        Dim oSB As New System.Text.StringBuilder("")
        oSB.Append("Imports System" & vbCrLf)
        oSB.Append("Imports System.Xml" & vbCrLf)
        oSB.Append("Imports System.Data" & vbCrLf)
        oSB.Append("Imports Microsoft.VisualBasic" & vbCrLf)
        oSB.Append("Namespace ReportFunctions" & vbCrLf)
        oSB.Append("Class EvalRunTime " & vbCrLf)
        oSB.Append(sFunction & vbCrLf)
        oSB.Append("End Class " & vbCrLf)
        oSB.Append("End Namespace" & vbCrLf)
        buildFunctionWrapper = oSB.ToString()

    End Function
End Class
