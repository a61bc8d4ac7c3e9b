' Windows form class whose Load handler does nothing and whose viewFile method returns an empty
' string for any parameters.
Option Compare Text

Imports FentaZa.GlobalStuff
Imports RalreNor

Public Class ViewFileViaWeb

    Private Sub ViewFileViaWeb_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Public Function viewFile(params() As Object) As String
        Try

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
