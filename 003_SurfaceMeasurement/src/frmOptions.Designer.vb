Partial Class frmOptions
    Inherits VelmeRel.Controls.OkCancelDialog

    Private lblDefaultRecipeFile As Label
    Private txtDefaultRecipeFile As TextBox
    Private btnSetDefaultRecipeFile, btnClearDefaultRecipeFile As Button
    Private lblPositionUnits As Label
    Private cmbPositionUnits As ComboBox
    Private lblCameraExposures As Label
    Private nudCameraExposures As NumericUpDown
    Private lblDelayPerPhaseStep As Label
    Private nudDelayPerPhaseStep As NumericUpDown
    Private lblDfpSavedIntensityImages As Label
    Private cmbDfpSavedIntensityImages As ComboBox
    Private chkInclude3DGraphTabInResultWindow, chkShowGraphAxesInPixels, chkCloseAllWindowsOnAcquire As CheckBox

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If btnSetDefaultRecipeFile IsNot Nothing Then
            RemoveHandler btnSetDefaultRecipeFile.Click, AddressOf btnSetDefaultRecipeFile_Click
        End If
        If btnClearDefaultRecipeFile IsNot Nothing Then
            RemoveHandler btnClearDefaultRecipeFile.Click, AddressOf btnClearDefaultRecipeFile_Click
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
