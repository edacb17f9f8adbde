Partial Class OvenParametersDialog
    Inherits VelmeRel.Controls.OkCancelDialog

    Protected Overrides Sub Dispose(disposing As Boolean)
        mOvenParameters.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
