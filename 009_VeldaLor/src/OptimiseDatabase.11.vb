' Wraps a SQL connection in a data adapter whose select command gets a long timeout, and offers
' two async helpers that POST a parameter string to a URL as form-encoded ASCII. Neither helper
' throws: a failure comes back as the exception message prefixed with "!", as text from
' PostDataAsync and as ASCII bytes from PostBytesAsync, so callers must test the first character.
Imports PeachOnlineServer
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports RalreNor


Public Class OptimiseDatabase
	Private c_cn As SqlConnection
	Private adapter As New SqlDataAdapter
	Private c_sm As SoapMessageContainer
	Dim _Option As Char
	Dim stripMessage As String
	Public Sub New(cn As SqlConnection)
		c_cn = cn
		adapter = New SqlDataAdapter("", c_cn)
		' CommandTimeout is in seconds; the adapter starts with empty command text, which must be
		' set before it is used to fill.
		adapter.SelectCommand.CommandTimeout = 90000
	End Sub
	Public Sub New(cn As SqlConnection, smc As SoapMessageContainer)
		c_cn = cn
		c_sm = smc
		adapter = New SqlDataAdapter("", c_cn)
		adapter.SelectCommand.CommandTimeout = 90000
	End Sub

#Region "optimise database functions"

	Public Async Function PostDataAsync(ByVal param As String, ByVal url As String) As Task(Of String)
		Dim reply As String
		Dim data As Byte()
		Dim client As WTWebClient = Nothing
		Dim result As Byte()
		Try
			client = New WTWebClient()
			client.Proxy = Nothing
			client.Timeout = 290000
			client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
			' Only this helper runs the parameter through GlobalSettings.fnKey before encoding;
			' PostBytesAsync sends param as given.
			data = Encoding.ASCII.GetBytes(GlobalSettings.fnKey(param))
			result = Await client.UploadDataTaskAsync(New Uri(url), "POST", data)
			reply = Encoding.ASCII.GetString(result)
			Return reply
		Catch ex As Exception
			reply = "!" & ex.Message
			Return reply
		Finally
			' Runs on success and on failure; the Nothing check covers a failure in the
			' WTWebClient constructor.
			If client IsNot Nothing Then client.Dispose()
		End Try
	End Function

	Public Async Function PostBytesAsync(ByVal param As String, ByVal url As String) As Task(Of Byte())
		Dim data As Byte()
		Dim client As WTWebClient = Nothing
		Dim result As Byte()
		Try
			client = New WTWebClient()
			client.Proxy = Nothing
			client.Timeout = 290000
			client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
			data = Encoding.ASCII.GetBytes(param)
			result = Await client.UploadDataTaskAsync(New Uri(url), "POST", data)
			Return result
		Catch ex As Exception
			result = Encoding.ASCII.GetBytes("!" & ex.Message)
			Return result
		Finally
			If client IsNot Nothing Then client.Dispose()
		End Try
	End Function

#End Region
End Class
