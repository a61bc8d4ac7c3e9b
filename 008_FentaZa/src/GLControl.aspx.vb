''' <summary>
''' Code-behind for an ASP.NET page; its Page_Load handler contains no statements.
''' </summary>
Public Class GLControl
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
