Option Compare Text

Namespace DxCore
    ''' <summary>Base of OptimiseDatabase: the shared members its pieces use.</summary>
    Public Class DX_gb
    End Class
End Namespace
