Option Compare Text

''' <summary>A DataGridView that paints through a back buffer.</summary>
Public Class DoubleBufferedDataGridView
    Inherits DataGridView

    Public Sub New()
        DoubleBuffered = True
    End Sub
End Class

''' <summary>The search-terms control; the optimiser's analysis keeps a list of its criteria.</summary>
Public Class SearchCriteriaControl
    Inherits UserControl

    Public Class SearchCriteria
    End Class
End Class
