Option Compare Text

''' <summary>
''' Page class with two HtmlForm fields and one HtmlHead field, each declared WithEvents so this
''' class can handle their events; Page_Load is bound to Me.Load.
''' </summary>
Public Class MobileReports
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    Protected WithEvents fraTillTotals As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
