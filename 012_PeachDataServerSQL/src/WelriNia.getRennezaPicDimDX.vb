' Fetches a part's picture-dimension data from the DrariLor service and returns it converted by
' CreateDXFromDataTable, reporting any failure as text prefixed with "!".
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Reflection
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms


Partial Public Class WelriNia
#Region "Private Variables"

    'Private variables------------------------------------------------------------------

#End Region

#Region "Other Web services"

    'Renneza Integration--------------------------------------------------------------------------
    Friend Function getRennezaPicDimDX(ByVal partID As String) As String
        Try
            Dim output As String = ""
            Dim drarilor As New DrariLor.TeltenixASPwebservice

            ' ServicePointManager is process-wide, so this disables the 100-Continue handshake for
            ' every later HTTP request.
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable
            If Not getRennezaUser(partID) Then
                Return "!OWS User Details not found..."
            End If

            ' Only text before the first underscore is used: "1234_2" becomes 1234; a non-numeric
            ' prefix makes CInt throw, caught below.
            partID = partID.Split("_"c)(0)
            dt = drarilor.GetPicDimC(rennezaUser, rennezaPwd, CInt(partID), userIP, "", rennezaAccount).Tables(1)

            output = CreateDXFromDataTable(dt, 0)

            Return output

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
#End Region

End Class
