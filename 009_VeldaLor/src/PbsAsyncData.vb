' Runs a server function call and reports the result through DataCall_Completed, with a
' PBSEventArgs carrying the reply, function ID, elapsed time and success flag. When a server
' address is given, the parameters are posted asynchronously as form data, and UploadDataCompleted
' raises the event once the reply arrives. When no address is given, NetObj.GetSTAFunction runs
' directly and the event fires before getData returns. Failures are marked by a leading "!", the
' same marker PBSEventArgs tests.
Option Compare Text

Imports System.Net

Friend Class PbsAsyncData
    Public Event DataCall_Completed As EventHandler
    ''' <summary>
    ''' Restarted by each getData call and stopped by whichever path raises the event. Overlapping
    ''' calls on one instance therefore share one timing.
    ''' </summary>
    Dim sw As New Stopwatch

    Friend Sub getData(serverIP As String, functionParams As String, functionID As String)
        sw.Restart()
        Try
            Try
                If serverIP > "" Then
                    Dim tPre As String = "http://"
                    If InStr(LCase(serverIP), "http") = 1 Then
                        tPre = ""
                    End If
                    Dim htmlAPI As String = tPre & serverIP & "/peachonline/peachonlineserver.aspx"
                    ' A key is appended only when the parameters do not already carry one.
                    If InStr(functionParams, "&key=") <= 0 Then
                        functionParams = functionParams & GlobalSettings.addKey(functionParams)
                    End If

                    Using client As New WebClient
                        client.Proxy = Nothing
                        client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                        ' The body is encoded as ASCII, so any non-ASCII character is sent as "?".
                        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(functionParams)

                        AddHandler client.UploadProgressChanged, AddressOf UploadProgressChanged
                        AddHandler client.UploadDataCompleted, AddressOf UploadDataCompleted

                        ' The function ID travels as the upload's user state because that is the
                        ' only link the completion handler has back to this call.
                        Dim strFunc As Object = functionID
                        client.UploadDataAsync(New Uri(htmlAPI), "POST", data, strFunc)
                    End Using
                Else
                    Dim result As String = NetObj.GetSTAFunction(functionParams)
                    ' DataLength keeps the 0 from the empty constructor argument, because Data is
                    ' assigned afterwards.
                    Dim dataArgs As New PBSEventArgs("", "", 0)
                    sw.Stop()
                    dataArgs.Data = result
                    dataArgs.DataFunction = functionID
                    dataArgs.DataDuration = sw.ElapsedMilliseconds
                    dataArgs.DataSuccess = True

                    RaiseEvent DataCall_Completed("PeachOnlineServer", dataArgs)

                End If
            Catch ex As WebException
                ' A WebException here raises DataCall_Completed as a failure.
                Dim errArgs As New PBSEventArgs("", "", 0)
                sw.Stop()
                errArgs.Data = "!" & ex.Message
                errArgs.DataFunction = functionID
                errArgs.DataDuration = sw.ElapsedMilliseconds
                errArgs.DataSuccess = False
                RaiseEvent DataCall_Completed("PeachOnlineServer", errArgs)
                Return
            End Try
        Finally

        End Try
    End Sub

    Private Sub UploadProgressChanged(ByVal sender As Object, ByVal e As System.Net.UploadProgressChangedEventArgs)
        Return
    End Sub

    Private Sub UploadDataCompleted(ByVal sender As Object, ByVal e As System.Net.UploadDataCompletedEventArgs)
        Dim dataArgs As New PBSEventArgs("", "", 0)
        sw.Stop()
        If Not IsNothing(e.Error) Then
            dataArgs.Data = "!" & e.Error.Message
            dataArgs.DataFunction = CStr(e.UserState)
            dataArgs.DataDuration = sw.ElapsedMilliseconds
            dataArgs.DataSuccess = False
        Else
            Dim data As Byte() = e.Result
            ' The reply is decoded as UTF-8, although the request body was sent as ASCII.
            Dim result As String = New System.Text.UTF8Encoding().GetString(data)
            dataArgs.Data = result
            dataArgs.DataFunction = CStr(e.UserState)
            dataArgs.DataDuration = sw.ElapsedMilliseconds
            dataArgs.DataSuccess = True
        End If

        RaiseEvent DataCall_Completed("PeachOnlineServer", dataArgs)
    End Sub

End Class

''' <summary>
''' Success is derived from the reply text: "!timeout" gives False, while "OK" gives True. An empty
''' string also gives True, because Mid returns "" for it.
''' </summary>
Friend Class PBSEventArgs
    Inherits EventArgs
    Public DataSuccess As Boolean

    Public Data As String
    Public DataFunction As String
    Public DataLength As Double
    Public DataDuration As Double

    Public Sub New(strData As String, strFunctionName As String, callDuration As Double)
        If Mid(strData, 1, 1) <> "!" Then
            Me.DataSuccess = True
        Else
            Me.DataSuccess = False
        End If

        Me.Data = strData
        Me.DataFunction = strFunctionName
        Me.DataLength = Me.Data.Length()
        Me.DataDuration = callDuration
    End Sub

End Class
