Partial Public Class frmCameraSelector
    Inherits System.Windows.Forms.Form

    Private cmbCamera As ComboBox

End Class
