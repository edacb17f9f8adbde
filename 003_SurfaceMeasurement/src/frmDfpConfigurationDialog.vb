' Builds a configuration dialog in code that offers a choice between high and 8-bit depth and,
' when lens configurations are supplied, a drop-down of installed lenses. The constructor lays out
' each control relative to the previous one and sizes the window to fit. The lens list and the
' combo box are filled in the same order, so a combo index is also a list index. When no lenses
' are supplied, the combo box stays Nothing; the lens property and the OK handler both check for
' this.
Imports VelmeRel.LensController

Public Class frmDfpConfigurationDialog

    ''' <summary>
    ''' List of all possible lens configurations.
    ''' </summary>
    Private mAvailableLensConfigurations As List(Of LensControllerConfiguration)

    ''' <summary>
    ''' Only offers the choice between the 8-bit and high bit depth.
    ''' </summary>
    Public Sub New()
        ' Passing Nothing skips the lens section, so this form only supports bit depth and its
        ' LensConfiguration property throws.
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Requires a list of all possible lens configurations.
    ''' </summary>
    ''' <param name="AvailableLensConfigurations"></param>
    Public Sub New(ByVal AvailableLensConfigurations As List(Of LensControllerConfiguration))
        ' Set text
        Me.Text = "DFP Configuration"

        ' Bit Depth
        grpBitDepth = New GroupBox
        grpBitDepth.Text = "Bit Depth"
        grpBitDepth.Location = New Point(20, 20)
        Me.Controls.Add(grpBitDepth)

        rbtHighBitDepth = New RadioButton
        rbtHighBitDepth.AutoSize = True
        rbtHighBitDepth.Text = "High"
        rbtHighBitDepth.Checked = True
        rbtHighBitDepth.Location = New Point(20, 26)
        grpBitDepth.Controls.Add(rbtHighBitDepth)

        lblHighBitDepth = New Label
        lblHighBitDepth.Text = "Superior measurement resolution (larger acquisition file size)"
        lblHighBitDepth.AutoSize = True
        ' Each control's position is derived from the Bottom of the one above, so moving or
        ' resizing one control shifts everything below it.
        lblHighBitDepth.Location = New Point(rbtHighBitDepth.Left, rbtHighBitDepth.Bottom + 4)
        grpBitDepth.Controls.Add(lblHighBitDepth)

        rbt8BitDepth = New RadioButton
        rbt8BitDepth.AutoSize = True
        rbt8BitDepth.Text = "Standard"
        rbt8BitDepth.Location = New Point(rbtHighBitDepth.Left, lblHighBitDepth.Bottom + 20)
        grpBitDepth.Controls.Add(rbt8BitDepth)

        lbl8BitDepth = New Label
        lbl8BitDepth.Text = "Standard measurement resolution (smaller acquisition file size)"
        lbl8BitDepth.AutoSize = True
        lbl8BitDepth.Location = New Point(rbt8BitDepth.Left, rbt8BitDepth.Bottom + 4)
        grpBitDepth.Controls.Add(lbl8BitDepth)

        ' Compute size
        grpBitDepth.Size = New Size(Math.Max(lblHighBitDepth.Right, lbl8BitDepth.Right) + 20, _
            lbl8BitDepth.Bottom + 26)
        ' Width mirrors the group's left margin on the right side; e.g. Left 20 and width 400 give
        ' a client width of 440, with 60 pixels left below the group.
        Me.ClientSize = New Size(grpBitDepth.Width + grpBitDepth.Left * 2, grpBitDepth.Bottom + 60)

        ' Add in a selector for the available lenses
        If AvailableLensConfigurations Is Nothing OrElse AvailableLensConfigurations.Count = 0 Then
            ' Returning here leaves cmbLenses and mAvailableLensConfigurations as Nothing.
            Return
        End If

        grpInstalledLenses = New GroupBox
        grpInstalledLenses.Width = grpBitDepth.Width
        grpInstalledLenses.Text = "Installed Lenses"
        grpInstalledLenses.Location = New Point(grpBitDepth.Left, grpBitDepth.Bottom + 24)
        Me.Controls.Add(grpInstalledLenses)

        cmbLenses = New ComboBox
        cmbLenses.Width = 290
        cmbLenses.DropDownStyle = ComboBoxStyle.DropDownList
        cmbLenses.Location = New Point(20, 30)
        grpInstalledLenses.Controls.Add(cmbLenses)

        grpInstalledLenses.Height = cmbLenses.Bottom + 24

        ' The list and the combo items are added in the same order, so combo index j always refers
        ' to list entry j.
        mAvailableLensConfigurations = New List(Of LensControllerConfiguration)
        For Each AvailableLens In AvailableLensConfigurations
            If String.IsNullOrWhiteSpace(AvailableLens.SourceFilename) Then
                ' A SourceFilename is required because the LensConfiguration setter finds entries
                ' by that value.
                Throw New Exception("AvailableLensConfigurations must have a SourceFilename.")
            End If
            mAvailableLensConfigurations.Add(AvailableLens)
            cmbLenses.Items.Add(AvailableLens.Description(False))
        Next

        ' Index 0 exists because an empty list returned earlier.
        cmbLenses.SelectedIndex = 0

        ' Only the height grows, because the lens group was given the same width as the bit depth
        ' group.
        Me.ClientSize = New Size(Me.ClientSize.Width, grpInstalledLenses.Bottom + 60)
    End Sub

    ''' <summary>
    ''' True for high bit depth, false for 8-Bit mode.
    ''' </summary>
    ''' <value></value>
    Public Property HighBitDepth() As Boolean
        Get
            Return rbtHighBitDepth.Checked
        End Get
        Set(ByVal Value As Boolean)
            ' Checking one radio button unchecks the other, since both sit in the same group box.
            If Value Then
                rbtHighBitDepth.Checked = True
            Else
                rbt8BitDepth.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Currently selected LensControllerConfiguration.  Exception when no LensConfiguration is set.
    ''' </summary>
    Public Property LensConfiguration() As LensControllerConfiguration
        Get
            If cmbLenses Is Nothing Then Throw New Exception("LensConfiguration property is not supported in the current dialog configuration.")
            ' Relies on the list and the combo items sharing the same indices.
            Return mAvailableLensConfigurations(cmbLenses.SelectedIndex)
        End Get
        Set(ByVal Value As LensControllerConfiguration)
            If cmbLenses Is Nothing Then Throw New Exception("LensConfiguration property is not supported in the current dialog configuration.")
            ' Clearing the selection first means a Nothing or unmatched value leaves no lens
            ' selected, and the OK handler then rejects the dialog.
            cmbLenses.SelectedIndex = -1

            If Value Is Nothing Then Return

            If String.IsNullOrWhiteSpace(Value.SourceFilename) Then Throw New Exception("LensConfiguration must have a SourceFilename.")
            ' The file must exist on disk. The first entry whose SourceFilename string equals the
            ' value's is then selected, so the same path written in a different form does not
            ' match.
            If Not IO.File.Exists(Value.SourceFilename) Then Throw New Exception("LensConfiguration source file does not exist.")

            For j = 0 To mAvailableLensConfigurations.Count - 1
                If mAvailableLensConfigurations(j).SourceFilename = Value.SourceFilename Then
                    cmbLenses.SelectedIndex = j
                    Return
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Ensure that the user has chosen one of the available lens configurations if any have been provided.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This check only applies when the lens selector exists; a bit-depth-only dialog goes
        ' straight to the base handler.
        If Not cmbLenses Is Nothing AndAlso cmbLenses.SelectedIndex < 0 Then
            MessageBox.Show("Select the currently installed lenses.", _
                Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' The base handler is reached only once a lens has been selected, or when there is no lens
        ' selector.
        MyBase.OK_Button_Click(sender, e)
    End Sub
End Class
