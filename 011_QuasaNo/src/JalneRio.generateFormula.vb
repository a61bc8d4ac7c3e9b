' Evaluates a formula string by turning it into a small VB function, compiling it in memory and
' invoking it by reflection to get a Double, and also fetches vehicle and part-group data from a
' remote service as text. The formula path lowercases keywords, rewrites if/then/else text into
' return statements, wraps the source with buildFunctionWrapper, compiles it and calls
' calcFormula. The result lands in the shared doubleThreadResult field as well as being returned.
' Each service lookup first calls getRennezaUser, which fills the shared rennezaUser, rennezaPwd,
' rennezaAccount and reference fields from an underscore-joined parameter or an OWS ini file, so
' it must run before the service call. Each lookup then turns the first returned table into text
' with CreateDXFromDataTable, and failures come back as text starting with "!".
Imports System.CodeDom.Compiler
Imports GemBox.Spreadsheet
Imports System.Text.RegularExpressions
Imports System.IO

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the value of the compiled formula, or 0 when compilation fails (the first compiler
    ''' error is logged and evalResult keeps its default 0) or when any step throws, so a result of
    ''' 0 cannot be told apart from a failure.
    ''' </summary>
    Friend Function generateFormula(sValue As String) As Double
        Dim sEvalFunction As String = ""
        Try
            Dim watch As Stopwatch = New Stopwatch()
            Dim watch_eval As Stopwatch = New Stopwatch()
            watch_eval.Start()
            ' The referenced assemblies below are the only libraries the generated formula code
            ' can call into besides mscorlib.
            Dim codeProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VB")
            Dim compilerParams As CompilerParameters = New CompilerParameters()
            compilerParams.GenerateInMemory = True
            compilerParams.GenerateExecutable = False
            compilerParams.ReferencedAssemblies.Add("System.dll")
            compilerParams.ReferencedAssemblies.Add("System.Data.dll")
            compilerParams.ReferencedAssemblies.Add("System.Xml.dll")
            compilerParams.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

            Dim fSource As System.Text.StringBuilder = New System.Text.StringBuilder("")
            ' The generated function is named calcFormula, and the reflection lookup after
            ' compiling searches for this exact name, so the two must stay identical.
            fSource.Append("Function calcFormula(fValue as string) As Double" & vbNewLine)
            Dim sEval As String = sValue
            Dim i As Integer = 0
            ' Lowercases every occurrence of if, then, else, trim( and val( in place with the Mid
            ' statement, which keeps the string length, so position i stays aligned; for example
            ' "IF A>1 THEN 2 ELSE 3" becomes "if A>1 then 2 else 3". The Replace calls below are
            ' case-sensitive and only match these lowercase forms. A match inside a longer word is
            ' lowercased too.
            For i = 1 To Len(sEval)
                If Mid(LCase(sEval), i, 3) = "if " Then
                    Mid(sEval, i, 3) = "if "
                End If
                If Mid(LCase(sEval), i, 4) = "then" Then
                    Mid(sEval, i, 4) = "then"
                End If
                If Mid(LCase(sEval), i, 4) = "else" Then
                    Mid(sEval, i, 4) = "else"
                End If
                If Mid(LCase(sEval), i, 5) = "trim(" Then
                    Mid(sEval, i, 5) = "trim("
                End If
                If Mid(LCase(sEval), i, 4) = "val(" Then
                    Mid(sEval, i, 4) = "val("
                End If
            Next
            'correct function calling
            If InStr(LCase(sEval), "if ") > 0 Then
                ' Joins a multi-line formula into one line so it compiles as a single-line If
                ' statement.
                sEval = sEval.Replace(vbCrLf, " ")

                ' Collapses every run of spaces to one so the exact patterns in the Replace calls
                ' below can match.
                While (InStr(sEval, "  ") > 0)
                    sEval = sEval.Replace("  ", " ")
                End While
                ' Inserts a return after every then and else so each branch returns its value,
                ' e.g. "if x > 1 then 5 else 0" becomes "if x > 1 then return 5 else return 0".
                sEval = sEval.Replace("then", "then return ").Replace("else", "else return ")
                ' Removes the double space that the previous step creates when then or else was
                ' already followed by a space.
                sEval = sEval.Replace("  ", " ")
                sEval = sEval.Replace("then return if ", " if ")
                sEval = sEval.Replace("then val", "then return val")
                sEval = sEval.Replace("then trim", "then return trim")
            Else
                'no if in string
                sEval = "return " & sEval
            End If

            fSource.Append(sEval & vbNewLine)
            fSource.Append("End Function" & vbNewLine)
            sEvalFunction = fSource.ToString
            ' The instance created after compiling is looked up as ReportFunctions.EvalRunTime, so
            ' the wrapped source has to declare that type around calcFormula.
            Dim wrappedEval As String = buildFunctionWrapper(sEvalFunction)

            Dim results As CompilerResults = codeProvider.CompileAssemblyFromSource(compilerParams, wrappedEval)
            Dim evalResult As Double
            Dim evalObj As Object = Nothing
            Dim evalObjType As System.Type = Nothing
            Dim evalGetValue As System.Reflection.MethodInfo = Nothing

            ' Runs the function only after a clean compile; otherwise just the first error text is
            ' logged.
            If results.Errors.Count = 0 Then
                Dim compiledAssembly As System.Reflection.Assembly = results.CompiledAssembly()
                evalObj = compiledAssembly.CreateInstance("ReportFunctions.EvalRunTime")
                evalObjType = evalObj.GetType()
                evalGetValue = evalObjType.GetMethod("calcFormula")
                Dim parameters(0) As String
                ' The rewritten formula text itself is passed as the fValue argument.
                parameters(0) = sEval
                watch.Start()
                ' Invoke returns an Object, which the assignment converts to Double implicitly.
                evalResult = evalGetValue.Invoke(evalObj, parameters)
                watch.Stop()
                watch_eval.Stop()
                watch.Start()
                watch.Stop()
            Else
                PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, results.Errors(0).ErrorText)
                watch.Start()
                watch.Stop()
            End If

            ' Keeps the value in the class field doubleThreadResult as well as returning it.
            doubleThreadResult = evalResult
            generateFormula = doubleThreadResult

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            doubleThreadResult = 0
            generateFormula = doubleThreadResult
        End Try
    End Function

    ''' <summary>
    ''' Runs calcFormula on a new single-threaded-apartment thread with sValue as its argument, then
    ''' blocks on Join until that thread ends. The value comes back only through the threadResult
    ''' field, which is read after Join returns.
    ''' </summary>
    Friend Function evalFormula(sValue As String) As String


        Dim threadS As System.Threading.Thread = New System.Threading.Thread(AddressOf calcFormula)
        threadS.SetApartmentState(System.Threading.ApartmentState.STA)

        threadS.Start(sValue)
        threadS.Join()
        Return threadResult

    End Function
    Private Function evalStringFormula(sValue As String) As String
        Return ""
    End Function
    ''' <summary>
    ''' Returns True only when the chosen ini file exists. paramUser is split on "_": with more than
    ''' one part the file is "OWS_" plus the second part plus ".ini", otherwise "OWS.ini". Five
    ''' parts give user, password and account from parts 2 to 4, and six parts shift them one place
    ''' right. For example, "details_ABC_12_pw_acc" reads OWS_ABC.ini with user 12, password "pw"
    ''' and account "acc".
    ''' </summary>
    Friend Function getRennezaUser(paramUser) As Boolean
        Dim strRenneza As String
        Dim rennezaReturn As Boolean = False

        Dim strBasePath As String = AppDomain.CurrentDomain.BaseDirectory
        If paramUser.split("_").length > 1 Then
            strRenneza = "OWS_" & paramUser.split("_")(1) & ".ini"
            If paramUser.split("_").length = 5 Then
                rennezaUser = Val(paramUser.Split("_")(2))
                rennezaPwd = Trim(paramUser.Split("_")(3))
                rennezaAccount = Trim(paramUser.Split("_")(4))
            End If
            If paramUser.split("_").length = 6 Then
                rennezaUser = Val(paramUser.Split("_")(3))
                rennezaPwd = Trim(paramUser.Split("_")(4))
                rennezaAccount = Trim(paramUser.Split("_")(5))
            End If
        Else
            strRenneza = "OWS.ini"
        End If

        ' The path is the application base directory joined with "/" and the ini name.
        If System.IO.File.Exists(strBasePath & "/" & strRenneza) Then
            Dim FileReader As StreamReader
            FileReader = System.IO.File.OpenText(strBasePath & "/" & strRenneza)
            Dim rennezaLine As String
            Try
            While FileReader.Peek() >= 0
                rennezaLine = FileReader.ReadLine()

                ' The user, password and account are filled from the file only while they are
                ' still 0 or empty, so values taken from paramUser win. Matching is a substring
                ' test on the lowercased line, and the value is the text between the first and
                ' second "=", so "Pwd=ab=c" yields "ab". A matching line without "=" throws.
                If InStr(LCase(rennezaLine), "user") > 0 And rennezaUser = 0 Then
                    rennezaUser = Val(rennezaLine.Split("=")(1))
                End If

                If InStr(LCase(rennezaLine), "pwd") > 0 And rennezaPwd = "" Then
                    rennezaPwd = Trim(rennezaLine.Split("=")(1))
                End If

                If InStr(LCase(rennezaLine), "account") > 0 And rennezaAccount = "" Then
                    rennezaAccount = Trim(rennezaLine.Split("=")(1))
                End If

                ' Unlike the fields above, the reference settings are overwritten by each matching
                ' line, so the last one in the file wins.
                If InStr(LCase(rennezaLine), "refip") > 0 Then
                    rennezaRefIP = Trim(rennezaLine.Split("=")(1))

                End If
                If InStr(LCase(rennezaLine), "reflcn") > 0 Then
                    rennezaRefLocation = Trim(rennezaLine.Split("=")(1))
                End If
                If InStr(LCase(rennezaLine), ".mdb") > 0 Then
                    rennezaRefDB = Trim(rennezaLine.Split("=")(1))
                End If
            End While
            ' Defaults the reference database name when a reference IP is set but no .mdb line was
            ' found.
            If rennezaRefIP > "" And rennezaRefDB = "" Then rennezaRefDB = "PbsRef.mdb"
            Finally
                ' Closing in Finally releases the file even when a malformed line throws.
                FileReader.Close()
            End Try
            rennezaReturn = True
        End If

        getRennezaUser = rennezaReturn
    End Function

    ''' <summary>
    ''' returnField carries the query type before its first underscore and the credential parts
    ''' after it. The whole string goes to getRennezaUser before it is cut down to the query type.
    ''' </summary>
    Friend Function getRennezaVehiclesDX(returnField As String, make As String, model As String, year As String, series As String, engine As String, Optional custCode As String = "") As String
        Try
            Dim CreatedData As String
            CreatedData = ""
            Dim WS_PBS As New DrariLor.TeltenixASPwebservice
            ' This ServicePointManager setting is process-wide, so it applies to every later HTTP
            ' request in the application.
            System.Net.ServicePointManager.Expect100Continue = False

            Dim dsData As New DataSet
            Dim index As Integer
            Dim subEngineIndex As Integer
            index = 0
            subEngineIndex = 0
            Dim dtVehicle As New DataTable

            If getRennezaUser(returnField) = False Then Return "!OWS User Details not found..."
            returnField = returnField.Split("_")(0)
            ' For "details", engine is a "|"-separated list, and the service is queried once per
            ' engine.
            If LCase(returnField) = "details" Then
                Dim arrEngines() As String = engine.Split("|")
                For subEngineIndex = 0 To arrEngines.Length - 1
                    ' The first engine's table becomes the result. Tables for later engines get
                    ' the same added columns and values before their rows are copied in with
                    ' ImportRow, which relies on matching column names.
                    If subEngineIndex = 0 Then


                        dtVehicle = WS_PBS.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, arrEngines(subEngineIndex), True, False, False, False, True, True, True, True, False, True, False, userIP, custCode, rennezaAccount).Tables(0)
                        dtVehicle.Columns.Add("Make", GetType(String))
                        dtVehicle.Columns.Add("Model", GetType(String))
                        dtVehicle.Columns.Add("Year", GetType(String))
                        dtVehicle.Columns.Add("Series", GetType(String))
                        dtVehicle.Columns.Add("Engine", GetType(String))
                        dtVehicle.Columns.Add("YearRange", GetType(String))

                        For index = 0 To dtVehicle.Rows.Count - 1
                            dtVehicle.Rows(index)("Make") = make
                            dtVehicle.Rows(index)("Model") = model
                            dtVehicle.Rows(index)("Year") = year
                            dtVehicle.Rows(index)("Series") = series
                            dtVehicle.Rows(index)("Engine") = arrEngines(subEngineIndex)
                            ' Splits details at its first comma. "1998-2002, 2.0L" gives YearRange
                            ' "1998-2002" and Details " 2.0L", keeping the leading space. With no
                            ' comma, both columns hold the whole trimmed text.
                            dtVehicle.Rows(index)("YearRange") = Trim(dtVehicle.Rows(index)("details").split(",")(0))
                            Dim dtVehicleDetails As String = Trim(dtVehicle.Rows(index)("details"))
                            Dim commaIndex As Integer = InStr(dtVehicleDetails, ",")
                            If commaIndex > 0 Then
                                dtVehicleDetails = Mid(dtVehicleDetails, commaIndex + 1, Len(dtVehicleDetails))
                            End If
                            dtVehicle.Rows(index)("Details") = dtVehicleDetails
                        Next
                    Else
                        Dim dtVehicleTemp = WS_PBS.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, arrEngines(subEngineIndex), True, False, False, False, True, True, True, True, False, True, False, userIP, custCode, rennezaAccount).Tables(0)
                        dtVehicleTemp.Columns.Add("Make", GetType(String))
                        dtVehicleTemp.Columns.Add("Model", GetType(String))
                        dtVehicleTemp.Columns.Add("Year", GetType(String))
                        dtVehicleTemp.Columns.Add("Series", GetType(String))
                        dtVehicleTemp.Columns.Add("Engine", GetType(String))
                        dtVehicleTemp.Columns.Add("YearRange", GetType(String))

                        For index = 0 To dtVehicleTemp.Rows.Count - 1
                            dtVehicleTemp.Rows(index)("Make") = make
                            dtVehicleTemp.Rows(index)("Model") = model
                            dtVehicleTemp.Rows(index)("Year") = year
                            dtVehicleTemp.Rows(index)("Series") = series
                            dtVehicleTemp.Rows(index)("Engine") = arrEngines(subEngineIndex)
                            dtVehicleTemp.Rows(index)("YearRange") = Trim(dtVehicleTemp.Rows(index)("details").split(",")(0))
                            Dim dtVehicleDetails As String = Trim(dtVehicleTemp.Rows(index)("details"))
                            Dim commaIndex As Integer = InStr(dtVehicleDetails, ",")
                            If commaIndex > 0 Then
                                dtVehicleDetails = Mid(dtVehicleDetails, commaIndex + 1, Len(dtVehicleDetails))
                            End If
                            dtVehicleTemp.Rows(index)("Details") = dtVehicleDetails
                        Next
                        For index = 0 To dtVehicleTemp.Rows.Count - 1
                            dtVehicle.ImportRow(dtVehicleTemp.Rows(index))
                        Next
                    End If

                Next
            Else
                ' Any other query type makes a single call with the full engine string and returns
                ' the table unchanged.
                dtVehicle = WS_PBS.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, engine, True, False, False, False, True, True, True, True, False, True, False, userIP, "", rennezaAccount).Tables(0)
            End If
            CreatedData = CreateDXFromDataTable(dtVehicle, 0)
            getRennezaVehiclesDX = CreatedData
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Fetches groups and subgroups in one DataSet and adds a SubGroups column to each group row.
    ''' It scans every subgroup row whose partgroup equals the group's second column and joins their
    ''' second and third columns as "code:name" pairs separated by commas. For example, group 5 with
    ''' subgroups 10 Filters and 11 Belts gets "10:Filters,11:Belts".
    ''' </summary>
    Friend Function getRennezaGroupsDX(group As String) As String
        Try
            Dim CreatedData As String
            CreatedData = ""
            Dim WS_PBS As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False

            Dim dsData As New DataSet
            Dim index As Integer

            Dim subIndex As Integer
            index = 0
            subIndex = 0
            Dim partGroup As Integer
            Dim dtParts As New DataTable
            Dim dtParts2 As New DataTable
            Dim subGroups As String = ""

            If getRennezaUser(group) = False Then Return "!OWS User Details not found..."
            group = group.Split("_")(0)

            dsData = WS_PBS.PartGroupsSubGroupsC(rennezaUser, rennezaPwd, userIP, "", rennezaAccount)
            dtParts = dsData.Tables(0)
            dtParts2 = dsData.Tables(1)


            dtParts.Columns.Add("SubGroups", GetType(String))
            For index = 0 To dtParts.Rows.Count - 1
                partGroup = dtParts.Rows(index).Item(1)
                subGroups = ""
                For subIndex = 0 To dtParts2.Rows.Count - 1
                    If dtParts2.Rows(subIndex).Item("partgroup") = partGroup Then
                        If subGroups > "" Then subGroups = subGroups & ","
                        subGroups = subGroups & dtParts2.Rows(subIndex).Item(1) & ":" & dtParts2.Rows(subIndex).Item(2)
                    End If
                Next
                dtParts.Rows(index).Item("subGroups") = subGroups
            Next

            CreatedData = CreateDXFromDataTable(dtParts, 0)
            getRennezaGroupsDX = CreatedData
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Makes one service call for the group, subgroup and subcategory data and returns its first
    ''' table as text.
    ''' </summary>
    Friend Function getRennezaGroupSubCatDX(group As String, vID As String) As String
        Try
            Dim CreatedData As String
            CreatedData = ""
            Dim WS_PBS As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False

            Dim dsData As New DataSet
            Dim index As Integer

            Dim subIndex As Integer
            index = 0
            subIndex = 0
            Dim partGroup As Integer
            Dim dtParts As New DataTable

            If getRennezaUser(group) = False Then Return "!OWS User Details not found..."
            group = group.Split("_")(0)
            dsData = WS_PBS.PartGroupsSubGroupsSubcatC(rennezaUser, rennezaPwd, userIP, "", rennezaAccount)
            dtParts = dsData.Tables(0)
            CreatedData = CreateDXFromDataTable(dtParts, 0)
            getRennezaGroupSubCatDX = CreatedData
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" & ex.Message
        End Try
    End Function

End Class
