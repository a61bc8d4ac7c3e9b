' These methods look up vehicle and part data through the DrariLor web service and return the
' first or second result table as text from CreateDXFromDataTable. Each one first passes its full
' input ID, suffix included, to getRennezaUser, then reads the credential fields rennezaUser,
' rennezaPwd and rennezaAccount along with userIP. Only the part before the first underscore goes
' to the service. Failures come back as strings starting with "!", never as exceptions, and
' callers must test for that prefix. Plate lookups also append a line to a shared CSV log under a
' lock.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Math
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms
Partial Public Class JalneRio

#Region "RENNEZA SERVICE CALLS"
    Friend Function getRennezaVINDX(vinID As String) As String
        Try
            Dim s As String = ""
            Dim drariLor As New DrariLor.TeltenixASPwebservice
            ' This ServicePointManager setting is process-wide, so it also affects every other
            ' HTTP request made by the application from here on.
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable

            ' The user check gets the whole ID, so any suffix after the underscore is still
            ' available to it.
            If Not getRennezaUser(vinID) Then
                Return "!OWS User Details not found..."
            End If
            ' For example, "12345_X9" becomes "12345". An input with no underscore is kept whole,
            ' and an empty string stays empty.
            vinID = vinID.Split("_"c)(0)
            dt = drariLor.AdvancedVinC(rennezaUser, rennezaPwd, vinID, "", "", "", "", "", "", "", "", userIP, "", rennezaAccount).Tables(0)

            ' The six renames assume all of these lowercase columns exist once "make" does. A
            ' missing one throws, and the catch below turns that into a "!" result.
            If dt.Columns.Contains("make") Then
                dt.Columns("make").ColumnName = "Make"
                dt.Columns("model").ColumnName = "Model"
                dt.Columns("series").ColumnName = "Series"
                dt.Columns("engine").ColumnName = "Engine"
                dt.Columns("details").ColumnName = "Details"
                dt.Columns("yearrange").ColumnName = "YearRange"
                dt.Columns.Add("VehicleDescription")
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        ' For example, Ford, Falcon, XR6, 4.0 and Auto give "Ford Falcon XR6 4.0
                        ' Auto". Empty parts still leave their separating spaces.
                        dt.Rows(i).Item("VehicleDescription") = dt.Rows(i).Item("Make") & " " & dt.Rows(i).Item("Model") & " " & dt.Rows(i).Item("Series") & " " & dt.Rows(i).Item("Engine") & " " & dt.Rows(i).Item("Details")
                    Next
                End If
            Else
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        dt.Rows(i).Item("VehicleDescription") = dt.Rows(i).Item("VehicleDescription")
                    Next
                End If
            End If

            s = CreateDXFromDataTable(dt, 0)
            Return s
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    Friend Function getRennezaVehicleGroupsDX(vID As String) As String
        Try
            Dim s As String = ""
            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable

            If Not getRennezaUser(vID) Then
                Return "!OWS User Details not found..."
            End If
            Dim vehicleID As String = vID.Split("_"c)(0)
            Dim csg As String = ""
            If vID.Split("_"c).Length > 1 Then csg = vID.Split("_"c)(1)
            ' A non-numeric vehicle ID makes CInt throw, and a result with fewer than two tables
            ' makes Tables(1) throw. Both come back as "!" plus the exception message.
            dt = drariLor.PartGroupsSubGroupsVehicleC(rennezaUser, rennezaPwd, CInt(vehicleID), userIP, "", rennezaAccount).Tables(1)

            s = CreateDXFromDataTable(dt, 0)
            Return s
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    Friend Function getRennezaRegoDX(regoID As String, state As String, country As String) As String
        Try
            Dim s As String = ""
            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable
            Dim rego As String
            Dim vehID As String
            Dim csg As String
            Dim DS As DataSet
            Dim DT0 As DataTable

            If Not getRennezaUser(regoID) Then
                Return "!OWS User Details not found..."
            End If
            rego = regoID.Split("_"c)(0)
            csg = ""
            ' csg holds the text after the first underscore, or "" when there is none. Text after
            ' a second underscore is dropped.
            If regoID.Split("_"c).Length > 1 Then csg = regoID.Split("_"c)(1)

            'Check Renneza permission on User
            Dim blnRennezaAccess As Boolean
            ' The permission check comes before the plate lookup, so an account without the plate
            ' service never reaches that call.
            blnRennezaAccess = drariLor.VehicleByLicencePlateApermission(rennezaUser, rennezaPwd, rennezaAccount)
            If Not blnRennezaAccess Then
                Return "!Not Activated – contact Renneza for more info..."
            End If

            vehID = ""
            ' The csg suffix is sent as the vehicle ID only when no account is set.
            If rennezaAccount = "" Then vehID = csg
            DS = New DataSet
            DS = drariLor.VehicleByLicencePlateA(rennezaUser, rennezaPwd, state, country, rego, 1, userIP, vehID, rennezaAccount)
            If IsNothing(DS) Then
                Return "!Cannot get vehicle data - please contact Renneza for more info..."
            End If
            If DS.Tables.Count = 0 Then
                Return "!Cannot get vehicle data - please contact Renneza for more info..."
            End If
            DT0 = DS.Tables(0)

            ' The DX text is built before logging so the log's Result column records exactly what
            ' the caller gets back.
            s = CreateDXFromDataTable(DT0, 0)

            'Log searches
            Try
                ' The shared lock serializes the header check and the append across all instances
                ' in the process, so the header is written once and lines do not interleave.
                SyncLock _rennezaRegoLogLock
                Dim _CSVFilePath As String = System.AppDomain.CurrentDomain.BaseDirectory
                Dim _CSVFilename As String = "Renneza_Rego_Search.csv"
                ' FileMode.Append creates the file if it is missing, so this branch only decides
                ' whether the header line goes first.
                If Not File.Exists(_CSVFilePath & "\" & _CSVFilename) Then
                    Dim hdrs As String = "Date,UserID,Rego,State,Result"
                    Using _FileStream As New FileStream(_CSVFilePath & "\" & _CSVFilename, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        Using _StreamWriter As New StreamWriter(_FileStream)
                            _StreamWriter.WriteLine(hdrs)
                            _StreamWriter.Flush()
                            _StreamWriter.Close()
                        End Using
                    End Using
                End If

                ' The UserID column holds csg, and the Rego column holds the plate alone.
                Dim str As String = Now.ToString("dd/MMM/yy") & "," & EscapeRennezaCsvField(csg) & "," & EscapeRennezaCsvField(rego) & "," & EscapeRennezaCsvField(state) & "," & EscapeRennezaCsvField(s)
                Using _FileStream As New FileStream(_CSVFilePath & "\" & _CSVFilename, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Using _StreamWriter As New StreamWriter(_FileStream)
                        _StreamWriter.WriteLine(str)
                        _StreamWriter.Flush()
                        _StreamWriter.Close()
                    End Using
                End Using
                End SyncLock
            Catch ex As Exception
            End Try

            ' Any logging failure is swallowed above, so the lookup result is returned either way.
            Return s
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    Protected Shared ReadOnly _rennezaRegoLogLock As New Object

    ''' <summary>
    ''' This follows CSV quoting: a field with a comma, quote or line break is wrapped in quotes
    ''' with inner quotes doubled. For example, a,"b" becomes "a,""b""". Nothing becomes "".
    ''' </summary>
    Protected Shared Function EscapeRennezaCsvField(value As String) As String
        If value Is Nothing Then Return ""
        If value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

    Friend Function getRennezaPicDimDX(partID As String) As String
        Try
            Dim s As String = ""
            Dim drariLor As New DrariLor.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable

            If Not getRennezaUser(partID) Then
                Return "!OWS User Details not found..."
            End If
            partID = partID.Split("_"c)(0)

            ' The numeric part ID must convert with CInt, and the second result table is the one
            ' used.
            dt = drariLor.GetPicDimC(rennezaUser, rennezaPwd, CInt(partID), userIP, "", rennezaAccount).Tables(1)

            s = CreateDXFromDataTable(dt, 0)
            Return s
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
#End Region

End Class
