Option Compare Text

''' <summary>
''' Page class with a WithEvents form field and a Load handler attached through Handles.
''' </summary>
Public Class Messages
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
