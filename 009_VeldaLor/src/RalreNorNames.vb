' The designers name 007's VELVATIX controls PBSLabel, PBSCheckBox and PBSPanel: these join the names.
Namespace Global.RalreNor
    Public Class PBSLabel
        Inherits VELVATIXLabel
    End Class

    Public Class PBSCheckBox
        Inherits VELVATIXCheckBox
    End Class

    Public Class PBSPanel
        Inherits VELVATIXPanel
    End Class
End Namespace
