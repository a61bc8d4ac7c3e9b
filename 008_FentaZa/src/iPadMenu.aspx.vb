Option Compare Text

''' <summary>
''' Class with a single WithEvents form field; string comparisons in this file ignore case.
''' </summary>
Public Class iPadMenu

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

End Class
