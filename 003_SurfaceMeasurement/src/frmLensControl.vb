''' <summary>
''' Declares an empty tool window that takes all its behavior from frmFixedToolWindow.
''' </summary>
Public Class frmLensControl
    Inherits frmFixedToolWindow

End Class
