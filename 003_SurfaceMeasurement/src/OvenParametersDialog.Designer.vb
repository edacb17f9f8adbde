Partial Class OvenParametersDialog
    Inherits VelmeRel.Controls.OkCancelDialog

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            mOvenParameters.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
