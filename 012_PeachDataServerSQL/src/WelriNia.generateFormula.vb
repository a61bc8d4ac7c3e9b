' Fetches vehicle, part-group, VIN and licence-plate data from the DrariLor web service and turns
' each result table into a string with CreateDXFromDataTable. It also evaluates a formula string
' by compiling it at run time into a one-method Visual Basic assembly and invoking that method.
' Every lookup method first calls getRennezaUser with its underscore-suffixed argument, so the
' shared rennezaUser, rennezaPwd and rennezaAccount fields are filled before the service call
' reads them. Lookup failures come back as text starting with "!" instead of as exceptions. The
' plate lookup also appends one line per search to a CSV file in the application base directory,
' under a lock.
Imports System.Drawing.Color
Imports System.Drawing.ColorTranslator
Imports System.Web.HttpContext
Imports System.Xml
Imports System.IO
Imports System.Math
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Imports System.Collections.Specialized.StringDictionary
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms

Partial Public Class WelriNia


    ''' <summary>
    ''' Wraps sValue as the body of a compiled function calcFormula(fValue As String) As Double,
    ''' then runs it and returns its value. The result is also stored in the shared
    ''' doubleThreadResult field. A compile error, or any exception, is logged and gives 0.
    ''' </summary>
    Friend Function generateFormula(sValue As String) As Double
        Dim errorAt As String = ""
        Try
            Dim sw, swT As New Stopwatch
            swT.Start()
            Dim provider As System.CodeDom.Compiler.CodeDomProvider
            provider = System.CodeDom.Compiler.CodeDomProvider.CreateProvider("VB")

            ' Configure parameters
            Dim cp As New System.CodeDom.Compiler.CompilerParameters()
            ' The assembly is built in memory as a library. Code in a formula can only use types
            ' from the four referenced assemblies.
            cp.GenerateInMemory = True
            cp.GenerateExecutable = False
            cp.ReferencedAssemblies.Add("System.dll")
            cp.ReferencedAssemblies.Add("System.Data.dll")
            cp.ReferencedAssemblies.Add("System.Xml.dll")
            cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

            ' Build function text
            Dim sb As New StringBuilder("")
            sb.Append("Function calcFormula(fValue as string) As Double" & vbCrLf)
            Dim at As String = sValue
            Dim i As Integer = 0
            ' Walks every position and rewrites the keywords if, then, else, trim( and val( in
            ' lower case wherever they match in any case. The Replace calls below are
            ' case-sensitive, so they only work on this normalised text.
            For i = 1 To Len(at)
                If Mid(LCase(at), i, 3) = "if " Then Mid(at, i, 3) = "if "
                If Mid(LCase(at), i, 4) = "then" Then Mid(at, i, 4) = "then"
                If Mid(LCase(at), i, 4) = "else" Then Mid(at, i, 4) = "else"
                If Mid(LCase(at), i, 5) = "trim(" Then Mid(at, i, 5) = "trim("
                If Mid(LCase(at), i, 4) = "val(" Then Mid(at, i, 4) = "val("
            Next
            ' A conditional formula is flattened onto one line and its double spaces are
            ' collapsed. This lets each then and else branch be turned into a return statement.
            If InStr(LCase(at), "if ") > 0 Then
                at = at.Replace(vbCrLf, " ")
                Do While InStr(at, "  ") > 0
                    at = at.Replace("  ", " ")
                Loop

                ' Worked example: "if x > 1 then 5 else 6" becomes "if x > 1 then return  5 else
                ' return  6". The next line collapses the double spaces, giving "if x > 1 then
                ' return 5 else return 6".
                at = at.Replace("then", "then return ").Replace("else", "else return ")
                at = at.Replace("  ", " ")
                at = at.Replace("then return if ", " if ")
                at = at.Replace("then val", "then return val")
                at = at.Replace("then trim", "then return trim")
            Else
                ' A plain expression becomes a single return line, so "2*3" compiles as "return
                ' 2*3".
                at = "return " & at
            End If
            sb.Append(at & vbCrLf)
            sb.Append("End Function" & vbCrLf)
            Dim bb As String
            bb = sb.ToString

            Dim sWrapcode As String
            ' The wrapper text must declare the class ReportFunctions.EvalRunTime containing this
            ' function, because that class is created by name after compiling.
            sWrapcode = buildFunctionWrapper(bb)

            Dim objCom As System.CodeDom.Compiler.CompilerResults
            objCom = provider.CompileAssemblyFromSource(cp, sWrapcode)

            Dim a As System.Reflection.Assembly
            Dim o, t As Object
            Dim method As System.Reflection.MethodInfo
            Dim rt As System.Type
            Dim d As Double
            o = Nothing : t = Nothing
            method = Nothing

            ' Make sure we didn't have build errors
            If objCom.Errors.Count = 0 Then
                With objCom
                    ' Now that we've verified no build errors, let's attempt to run the run-time code
                    ' Get the newly-compiled RunTime class from the assembly, then
                    ' get a reference to its method "calcFormula"
                    a = .CompiledAssembly
                    ' CreateInstance takes the fully qualified class name. GetMethod then finds
                    ' calcFormula by its exact name.
                    o = a.CreateInstance("ReportFunctions.EvalRunTime")
                    rt = o.GetType()
                    method = rt.GetMethod("calcFormula")

                    Dim args(0) As String
                    ' The transformed formula text is passed as the single fValue argument.
                    args(0) = at
                    sw.Start()
                    ' Invoke returns an Object, which is converted to Double when assigned to d.
                    d = method.Invoke(o, args)
                    sw.Stop()
                    swT.Stop()

                    sw.Start()
                    sw.Stop()
                End With
            Else
                ' Only the first compiler error is logged. d keeps its default of 0, so a formula
                ' that fails to compile returns 0.
                LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, objCom.Errors(0).ErrorText)
                sw.Start()
                sw.Stop()
            End If

            doubleThreadResult = d
            Return doubleThreadResult
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            doubleThreadResult = 0.0
            Return doubleThreadResult
        End Try
    End Function

    ''' <summary>
    ''' Runs evalStringFormula on a new single-threaded-apartment thread and returns whatever
    ''' threadResult holds afterwards.
    ''' </summary>
    Friend Function evalFormula(sValue As String) As String
        Dim thread As New System.Threading.Thread(AddressOf evalStringFormula)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start(sValue)
        ' Join blocks the caller until the worker thread ends, so threadResult is read only after
        ' that thread has finished.
        thread.Join()
        Return threadResult
    End Function
    Private Function evalStringFormula(sValue As String) As String
        Return ""
    End Function

    ''' <summary>
    ''' Loads service credentials and reference settings into shared fields, from the
    ''' underscore-separated paramUser and an ini file in the application base directory. Returns
    ''' True only when that ini file exists.
    ''' </summary>
    Friend Function getRennezaUser(paramUser As Object) As Boolean
        getRennezaUser = False
        Dim currentLoc As String = System.AppDomain.CurrentDomain.BaseDirectory
        currentLoc = currentLoc.Replace("/", "\")
        Dim rennezaFile As String
        ' Example: "abc_shop_12_pw_acct" has five parts, so the file is OWS_shop.ini, rennezaUser
        ' is 12, rennezaPwd is "pw" and rennezaAccount is "acct". With six parts every value
        ' shifts one place to the right. With no underscore the file is OWS.ini.
        If paramUser.split("_").length > 1 Then
            rennezaFile = "OWS_" & paramUser.split("_")(1) & ".ini"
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
            rennezaFile = "OWS.ini"
        End If
        If System.IO.File.Exists(currentLoc & "\" & rennezaFile) = True Then
            Dim theFile As StreamReader = File.OpenText(currentLoc & "\" & rennezaFile)
            Dim aLine As String
            Try
            While theFile.Peek() >= 0
                aLine = theFile.ReadLine
                ' The matches are case-insensitive substring checks. The file only fills user, pwd
                ' and account while those fields are still 0 or empty, so values already set from
                ' paramUser take precedence. Each matching line must contain "=", or Split(...)(1)
                ' throws; Finally still closes the reader.
                If InStr(LCase(aLine), "user") > 0 And rennezaUser = 0 Then rennezaUser = Val(aLine.Split("=")(1))
                If InStr(LCase(aLine), "pwd") > 0 And rennezaPwd = "" Then rennezaPwd = Trim(aLine.Split("=")(1))
                If InStr(LCase(aLine), "account") > 0 And rennezaAccount = "" Then rennezaAccount = Trim(aLine.Split("=")(1))
                ' The refip, reflcn and .mdb settings have no such guard, so the last matching
                ' line in the file wins.
                If InStr(LCase(aLine), "refip") > 0 Then rennezaRefIP = Trim(aLine.Split("=")(1))
                If InStr(LCase(aLine), "reflcn") > 0 Then rennezaRefLocation = Trim(aLine.Split("=")(1))
                If InStr(LCase(aLine), ".mdb") > 0 Then rennezaRefDB = Trim(aLine.Split("=")(1))
            End While

            ' When a reference IP is set but no database name was read, the name defaults to
            ' PBSRef.mdb.
            If rennezaRefIP > "" And rennezaRefDB = "" Then rennezaRefDB = "PBSRef.mdb"
            Finally
                theFile.Close()
            End Try
            getRennezaUser = True
        End If

    End Function
    ''' <summary>
    ''' Runs a VehicleQueryC lookup and returns the table as a string. The first "_" segment of
    ''' returnField selects the query, and the whole value carries the credentials for
    ''' getRennezaUser.
    ''' </summary>
    Friend Function getRennezaVehiclesDX(returnField As String, make As String, model As String, year As String, series As String, engine As String, Optional custCode As String = "") As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            ' This setting is process-wide on ServicePointManager. It makes later HTTP requests
            ' send their bodies without waiting for a 100-Continue reply.
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataSet
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim dt As New DataTable
            ' The credentials must be loaded before the call below, because the service arguments
            ' read the fields that getRennezaUser sets.
            If Not getRennezaUser(returnField) Then Return "!OWS User Details not found..."
            returnField = returnField.Split("_")(0)
            If LCase(returnField) = "details" Then
                ' For a details query, engine may list several engines separated by "|". Each
                ' engine is queried separately, and the results are merged into one table.
                Dim arrEngines() As String = engine.Split("|")
                For j = 0 To arrEngines.Length - 1
                    If j = 0 Then
                        ' The first engine's table becomes dt and receives the extra columns.
                        ' Every row is tagged with the caller's make, model, year, series and that
                        ' engine.
                        dt = drariLor.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, arrEngines(j), True, False, False, False, True, True, True, True, False, True, False, userIP, custCode, rennezaAccount).Tables(0)
                        dt.Columns.Add("Make", GetType(System.String))
                        dt.Columns.Add("Model", GetType(System.String))
                        dt.Columns.Add("Year", GetType(System.String))
                        dt.Columns.Add("Series", GetType(System.String))
                        dt.Columns.Add("Engine", GetType(System.String))
                        dt.Columns.Add("YearRange", GetType(System.String))
                        For i = 0 To dt.Rows.Count - 1
                            dt.Rows(i).Item("Make") = make : dt.Rows(i).Item("Model") = model
                            dt.Rows(i).Item("Year") = year : dt.Rows(i).Item("Series") = series
                            dt.Rows(i).Item("Engine") = arrEngines(j)
                            ' The service's details text is split at its first comma. For example,
                            ' "1998-2002, 2.0L Turbo" gives YearRange "1998-2002" and Details "
                            ' 2.0L Turbo". Text with no comma stays whole in Details.
                            dt.Rows(i).Item("YearRange") = Trim(dt.Rows(i).Item("details").split(",")(0))
                            Dim newDetails As String = Trim(dt.Rows(i).Item("details"))
                            Dim detPos As Integer = InStr(newDetails, ",")
                            If detPos > 0 Then newDetails = Mid(newDetails, detPos + 1, Len(newDetails))
                            dt.Rows(i).Item("Details") = newDetails
                        Next
                    Else
                        ' Later engines are built the same way in dt2, so both tables share column
                        ' names.
                        Dim dt2 = drariLor.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, arrEngines(j), True, False, False, False, True, True, True, True, False, True, False, userIP, custCode, rennezaAccount).Tables(0)
                        dt2.Columns.Add("Make", GetType(System.String))
                        dt2.Columns.Add("Model", GetType(System.String))
                        dt2.Columns.Add("Year", GetType(System.String))
                        dt2.Columns.Add("Series", GetType(System.String))
                        dt2.Columns.Add("Engine", GetType(System.String))
                        dt2.Columns.Add("YearRange", GetType(System.String))

                        For i = 0 To dt2.Rows.Count - 1
                            dt2.Rows(i).Item("Make") = make : dt2.Rows(i).Item("Model") = model
                            dt2.Rows(i).Item("Year") = year : dt2.Rows(i).Item("Series") = series
                            dt2.Rows(i).Item("Engine") = arrEngines(j)
                            dt2.Rows(i).Item("YearRange") = Trim(dt2.Rows(i).Item("details").split(",")(0))
                            Dim newDetails As String = Trim(dt2.Rows(i).Item("details"))
                            Dim detPos As Integer = InStr(newDetails, ",")
                            If detPos > 0 Then newDetails = Mid(newDetails, detPos + 1, Len(newDetails))
                            dt2.Rows(i).Item("Details") = newDetails
                        Next
                        For i = 0 To dt2.Rows.Count - 1
                            ' ImportRow copies values by column name into dt, which already has
                            ' the added columns.
                            dt.ImportRow(dt2.Rows(i))
                        Next
                    End If
                Next
            Else
                ' Any other query type sends the whole engine string once, with an empty customer
                ' code.
                dt = drariLor.VehicleQueryC(rennezaUser, rennezaPwd, returnField, make, model, year, series, engine, True, False, False, False, True, True, True, True, False, True, False, userIP, "", rennezaAccount).Tables(0)
            End If

            retStr = CreateDXFromDataTable(dt, 0)
            Return retStr

        Catch ex As Exception
            ' The "!" prefix marks an error message for the caller instead of data.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the part groups table with a SubGroups column listing each group's subgroups. The
    ''' group argument only supplies the credentials suffix.
    ''' </summary>
    Friend Function getRennezaGroupsDX(group As String) As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataSet
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim k As Integer = 0

            Dim dsAll As DataSet
            Dim dt As New DataTable
            Dim dtSub As New DataTable
            Dim retList As String = ""
            If Not getRennezaUser(group) Then Return "!OWS User Details not found..."
            group = group.Split("_")(0)
            ' The service answer holds groups in table 0 and subgroups in table 1. The subgroups
            ' are linked to their group by the partgroup column.
            dsAll = drariLor.PartGroupsSubGroupsC(rennezaUser, rennezaPwd, userIP, "", rennezaAccount)
            dt = dsAll.Tables(0)
            dtSub = dsAll.Tables(1)

            Dim ti As String
            dt.Columns.Add("SubGroups", GetType(System.String))
            For i = 0 To dt.Rows.Count - 1
                ' Column 1 of a group row is converted to Integer and matched against each
                ' subgroup's partgroup value. Every group is compared with every subgroup row.
                k = dt.Rows(i).Item(1)
                ti = ""
                For j = 0 To dtSub.Rows.Count - 1
                    If dtSub.Rows(j).Item("partgroup") = k Then
                        If ti > "" Then ti = ti & ","
                        ' Example: group 5 with subgroup rows (10, Filters) and (11, Belts) gets
                        ' "10:Filters,11:Belts".
                        ti = ti & dtSub.Rows(j).Item(1) & ":" & dtSub.Rows(j).Item(2)
                    End If
                Next
                dt.Rows(i).Item("subGroups") = ti
            Next

            retStr = CreateDXFromDataTable(dt, 0)
            Return retStr

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns table 0 of PartGroupsSubGroupsSubcatC, after loading credentials from the suffix of
    ''' group.
    ''' </summary>
    Friend Function getRennezaGroupSubCatDX(group As String, vID As String) As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataSet
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim k As Integer = 0

            Dim dsAll As DataSet
            Dim dt As New DataTable
            If Not getRennezaUser(group) Then Return "!OWS User Details not found..."
            group = group.Split("_")(0)
            dsAll = drariLor.PartGroupsSubGroupsSubcatC(rennezaUser, rennezaPwd, userIP, "", rennezaAccount)
            dt = dsAll.Tables(0)

            retStr = CreateDXFromDataTable(dt, 0)
            Return retStr

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Looks up the first "_" segment of vinID through AdvancedVinC and returns the first table.
    ''' When that table has the vehicle columns, they are given capitalised names and a
    ''' VehicleDescription column is added.
    ''' </summary>
    Friend Function getRennezaVINDX(vinID As String) As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataTable
            If Not getRennezaUser(vinID) Then Return "!OWS User Details not found..."
            vinID = vinID.Split("_")(0)
            ds = drariLor.AdvancedVinC(rennezaUser, rennezaPwd, vinID, "", "", "", "", "", "", "", "", userIP, "", rennezaAccount).Tables(0)
            If ds.Columns.Contains("make") Then
                ds.Columns("make").ColumnName = "Make"
                ds.Columns("model").ColumnName = "Model"
                ds.Columns("series").ColumnName = "Series"
                ds.Columns("engine").ColumnName = "Engine"
                ds.Columns("details").ColumnName = "Details"
                ds.Columns("yearrange").ColumnName = "YearRange"
                ds.Columns.Add("VehicleDescription")
                If ds.Rows.Count > 0 Then
                    For i = 0 To ds.Rows.Count - 1
                        ' VehicleDescription is make, model, series, engine and details joined
                        ' with single spaces.
                        ds.Rows(i).Item("VehicleDescription") = ds.Rows(i).Item("Make") & " " & ds.Rows(i).Item("Model") & " " & ds.Rows(i).Item("Series") & " " & ds.Rows(i).Item("Engine") & " " & ds.Rows(i).Item("Details")
                    Next
                End If
            Else
                If ds.Rows.Count > 0 Then
                    For i = 0 To ds.Rows.Count - 1
                        ds.Rows(i).Item("VehicleDescription") = ds.Rows(i).Item("VehicleDescription")
                    Next
                End If
            End If



            retStr = CreateDXFromDataTable(ds, 0)
            Return retStr

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Sends the first "_" segment of vID as the vehicle id and returns the second table of the
    ''' service answer.
    ''' </summary>
    Friend Function getRennezaVehicleGroupsDX(vID As String) As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataTable
            If Not getRennezaUser(vID) Then Return "!OWS User Details not found..."
            Dim s_ID = vID.Split("_")(0)
            Dim s_i = ""
            If vID.Split("_").Length > 1 Then s_i = vID.Split("_")(1)
            ds = drariLor.PartGroupsSubGroupsVehicleC(rennezaUser, rennezaPwd, s_ID, userIP, "", rennezaAccount).Tables(1)
            retStr = CreateDXFromDataTable(ds, 0)
            Return retStr

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Finds a vehicle by licence plate, returns its data as a string and logs each successful
    ''' search to Renneza_Rego_Search.csv. regoID is "plate_user..." followed by the credentials
    ''' suffix.
    ''' </summary>
    Friend Function getRennezaRegoDX(regoID As String, state As String, country As String) As String
        Try
            Dim errorAt As String
            Dim retStr As String = ""

            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataTable
            If Not getRennezaUser(regoID) Then Return "!OWS User Details not found..."
            Dim s_regoID = regoID.Split("_")(0)
            Dim s_userID = ""
            If regoID.Split("_").Length > 1 Then s_userID = regoID.Split("_")(1)
            ' The service is first asked whether plate searches are enabled for these credentials.
            ' If not, a "!" message is returned without a lookup.
            Dim rennezaRego As Boolean = drariLor.VehicleByLicencePlateApermission(rennezaUser, rennezaPwd, rennezaAccount)
            If Not rennezaRego Then Return "!Not Activated – contact Renneza for more info..."
            Dim tempAccount As String = ""
            ' The second segment is sent as an extra account value only when no account came from
            ' getRennezaUser.
            If rennezaAccount = "" Then tempAccount = s_userID
            Dim dst As New DataSet
            dst = drariLor.VehicleByLicencePlateA(rennezaUser, rennezaPwd, state, country, s_regoID, 1, userIP, tempAccount, rennezaAccount)

            ' A missing dataset, or one with no tables, gets an error message instead of an
            ' exception from Tables(0).
            If IsNothing(dst) Then Return "!Cannot get vehicle data - please contact Renneza for more info..."
            If dst.Tables.Count = 0 Then Return "!Cannot get vehicle data - please contact Renneza for more info..."
            ds = dst.Tables(0)
            retStr = CreateDXFromDataTable(ds, 0)
            Try
                ' The lock spans both the existence check and the appends, so threads in this
                ' process cannot write the header twice or interleave lines. FileShare.ReadWrite
                ' lets other handles open the file meanwhile.
                SyncLock _rennezaRegoLogLock
                Dim sPath As String = System.AppDomain.CurrentDomain.BaseDirectory
                Dim sFile As String = "Renneza_Rego_Search.csv"
                Dim theLine As String
                If Not IO.File.Exists(sPath & "\" & sFile) Then
                    Dim theHeader As String = "Date,UserID,Rego,State,Result"
                    Using fs As New IO.FileStream(sPath & "\" & sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                        Dim sw As New StreamWriter(fs)
                        sw.WriteLine(theHeader)
                        sw.Flush()
                        sw.Close()
                    End Using
                End If
                ' Each line holds the day-month-year date, user, plate, state and the full
                ' returned string, each passed through EscapeRennezaCsvField.
                theLine = Now.ToString("dd/MMM/yy") & "," & EscapeRennezaCsvField(s_userID) & "," & EscapeRennezaCsvField(s_regoID) & "," & EscapeRennezaCsvField(state) & "," & EscapeRennezaCsvField(retStr)
                Using fs As New IO.FileStream(sPath & "\" & sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine(theLine)
                    sw.Flush()
                    sw.Close()
                End Using
                End SyncLock
            Catch exc As Exception
            End Try
            ' Logging errors are swallowed by the inner Catch, so the lookup result is returned
            ' even when the CSV cannot be written.
            Return retStr
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
End Class
