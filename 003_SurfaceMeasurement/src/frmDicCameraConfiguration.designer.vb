Partial Class frmDicCameraConfiguration
    Inherits VelmeRel.Controls.OkDialog

    Private grpCameraLayout As GroupBox
    Private rbtLeftRight As RadioButton
    Private rbtFrontBack As RadioButton
    Private rbtLeftRightFrontBack As RadioButton

    Private grpInstalledLenses As GroupBox
    Private cmbLenses As ComboBox
    Private lblDetails As Label

    Private btnSwapLeftAndRight As Button
    Private btnSwapFrontAndBack As Button

    Private mToolTip As ToolTip

    Protected Overrides Sub Dispose(Disposing As Boolean)
        RemoveHandler grpCameraLayout.MouseLeave, AddressOf grpCameraLayout_MouseLeave
        RemoveHandler grpCameraLayout.MouseMove, AddressOf grpCameraLayout_MouseMove
        RemoveHandler rbtLeftRight.Click, AddressOf rbtLeftRight_Click
        RemoveHandler rbtFrontBack.Click, AddressOf rbtFrontBack_Click
        RemoveHandler rbtLeftRightFrontBack.Click, AddressOf rbtLeftRightFrontBack_Click
        RemoveHandler cmbLenses.SelectionChangeCommitted, AddressOf cmbLenses_SelectionChangeCommitted
        RemoveHandler btnSwapLeftAndRight.Click, AddressOf btnSwapLeftAndRight_Click
        RemoveHandler btnSwapFrontAndBack.Click, AddressOf btnSwapFrontAndBack_Click
        MyBase.Dispose(Disposing)
    End Sub

End Class
