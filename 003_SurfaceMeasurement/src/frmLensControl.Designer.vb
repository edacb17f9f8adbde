Partial Class frmLensControl
    Inherits frmFixedToolWindow

End Class
