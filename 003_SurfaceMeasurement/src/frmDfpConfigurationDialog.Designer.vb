Imports VelmeRel.Controls

Partial Class frmDfpConfigurationDialog
	Inherits OkDialog

    ''' <summary>
    ''' Control for selecting between 8-bit and high bit depth.
    ''' </summary>
    Private grpBitDepth As GroupBox
    Private rbtHighBitDepth As RadioButton
    Private lblHighBitDepth As Label
    Private rbt8BitDepth As RadioButton
    Private lbl8BitDepth As Label

    ''' <summary>
    ''' OPTIONAL.  Control for selecting between installed lenses.
    ''' </summary>
    Private grpInstalledLenses As GroupBox
    Private cmbLenses As ComboBox

End Class
