' Page class that handles Load and declares no form field of its own.
Option Compare Text

Public Class HelpSignUp
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
