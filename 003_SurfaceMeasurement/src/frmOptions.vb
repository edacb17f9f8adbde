' Builds an options dialog whose rows depend on the current analysis equipment and, for one row,
' on a license check. The constructor creates controls in a fixed top-to-bottom order, jumping
' with GoTo labels past the rows that the equipment does not support. Each position is computed
' from the row above, and the form is sized last. Every equipment-specific field stays Nothing
' when its row is skipped. Each matching property checks for that Nothing and throws, so callers
' must read and write only the properties valid for the current equipment. The recipe row is
' initialized from UserConfiguration, while the other controls start at fixed defaults for the
' caller to overwrite.
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Engine
Imports VelmeRel.License
Imports VelmeRel.Utility

Partial Public Class frmOptions
    Inherits VelmeRel.Controls.OkCancelDialog

    ''' <summary>
    ''' Shared by the constructor, both button handlers and the DefaultRecipeFile setter to show the
    ''' selected recipe's directory when hovering over the text box.
    ''' </summary>
    Private mToolTip As ToolTip

    ''' <summary>
    ''' Rows are added in this order: recipe file, position units, either the phase-step delay and
    ''' camera-exposure rows or the saved-intensity-images row, the close-windows check box, then
    ''' the two graph check boxes. Later rows test which earlier fields are Nothing to decide where
    ''' to sit.
    ''' </summary>
    Public Sub New()
        Text = "Options"
        mToolTip = New ToolTip()

        ' All right-aligned captions share this width so their edges line up. For example, a
        ' caption at x=20 ends at x=150, and the recipe text box therefore starts at 155.
        Dim LEFT_CAPTION_WIDTH As Integer = 130

        ' Form internal layout magic
        If (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Animated_XY) _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Animated_Z) _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000) _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500) Then
            ' Animated and DIC equipment get no recipe row. The recipe label, text box and both buttons
            ' stay Nothing, and DefaultRecipeFile throws.
            GoTo LayOutControls
        End If
        ' The recipe text box (155 to 395), the Set button (403 to 453) and the Clear button (461
        ' to 511) are chained to this label's right edge. That chain later gives a form width of
        ' 511 + 24 = 535.
        lblDefaultRecipeFile = New Label() With {
            .Width = LEFT_CAPTION_WIDTH,
            .TextAlign = ContentAlignment.MiddleRight,
            .Location = New Point(20, 20),
            .Text = "Default Recipe File"
        }
        Controls.Add(lblDefaultRecipeFile)
        ' The box is read-only, so the file can change only through the buttons or the
        ' DefaultRecipeFile setter. Its Tag holds the full path, and its Text holds only the file
        ' name.
        txtDefaultRecipeFile = New TextBox() With {
            .ReadOnly = True,
            .Location = New Point(lblDefaultRecipeFile.Right + 5, lblDefaultRecipeFile.Top + 2),
            .Width = 240
        }
        Controls.Add(txtDefaultRecipeFile)
        btnSetDefaultRecipeFile = New Button() With {
            .Width = 50,
            .Text = "Set...",
            .Location = New Point(txtDefaultRecipeFile.Right + 8, lblDefaultRecipeFile.Top + 1)
        }
        ' No need to call BtnColor.Apply because this button will inherit the color from the parent form ancestor.
        AddHandler btnSetDefaultRecipeFile.Click, AddressOf btnSetDefaultRecipeFile_Click
        Controls.Add(btnSetDefaultRecipeFile)
        ' Placed on the same row as the Set button, 8 pixels to its right.
        btnClearDefaultRecipeFile = New Button() With {
            .Width = 50,
            .Text = "Clear",
            .Location = New Point(btnSetDefaultRecipeFile.Right + 8, btnSetDefaultRecipeFile.Top)
        }
        AddHandler btnClearDefaultRecipeFile.Click, AddressOf btnClearDefaultRecipeFile_Click
        Controls.Add(btnClearDefaultRecipeFile)

        ' For much the same reason we register the default (and user can change it), 
        ' we need to clear the default when it is unregistered.
        If String.IsNullOrWhiteSpace(UserConfiguration.Singleton.DefaultRecipeFile) Then
            btnClearDefaultRecipeFile.Enabled = False
        ElseIf Not IO.File.Exists(UserConfiguration.Singleton.DefaultRecipeFile) Then
            ' A stored path whose file has disappeared triggers a warning. The stored setting is
            ' then blanked immediately, so the saved configuration changes even if the dialog is
            ' later cancelled.
            MessageBox.Show(
                "The previously assigned CreateReport Default Settings File" + vbCr + vbCr +
                        IO.Path.GetFileName(UserConfiguration.Singleton.DefaultRecipeFile) + vbCr + vbCr +
                        "no longer exists.", "Surface Measurement Configuration Error",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            UserConfiguration.Singleton.DefaultRecipeFile = String.Empty
            btnClearDefaultRecipeFile.Enabled = False
        Else
            ' The full path goes into Tag, which the DefaultRecipeFile getter returns. The text
            ' box shows only the file name, and the tooltip shows the directory.
            txtDefaultRecipeFile.Tag = UserConfiguration.Singleton.DefaultRecipeFile
            txtDefaultRecipeFile.Text = IO.Path.GetFileName(UserConfiguration.Singleton.DefaultRecipeFile)
            mToolTip.SetToolTip(txtDefaultRecipeFile, IO.Path.GetDirectoryName(UserConfiguration.Singleton.DefaultRecipeFile))
            btnClearDefaultRecipeFile.Enabled = True
        End If

' Every path reaches this point, including equipment that skipped the recipe row.
LayOutControls:
        ' We will not show paramters with obsolete recipe parameters.
        If AnalysisEngine.singleton.Equipment.ToString.ToLower.Contains("dfp") Then
            GoTo CheckForThermoire
        End If
        ' Created with New before any settings, so later rows see a non-Nothing lblPositionUnits
        ' whenever this branch runs.
        lblPositionUnits = New Label()
        ' lblDefaultRecipeFile is Nothing only for animated and DIC equipment. Position units is then the
        ' first row and uses an AutoSize caption instead of the right-aligned one.
        If lblDefaultRecipeFile IsNot Nothing Then
            lblPositionUnits.Width = LEFT_CAPTION_WIDTH
            lblPositionUnits.TextAlign = ContentAlignment.MiddleRight
            ' Placed 16 pixels below the recipe caption and left-aligned with it.
            lblPositionUnits.Location = New Point(lblDefaultRecipeFile.Left, lblDefaultRecipeFile.Bottom + 16)
        Else
            ' First control 
            lblPositionUnits.AutoSize = True
            lblPositionUnits.Location = New Point(20, 20)
        End If
        lblPositionUnits.Text = "Position Units"
        Controls.Add(lblPositionUnits)
        cmbPositionUnits = New ComboBox() With {
            .Width = 60,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' The items are enum values rather than strings, so the list shows each value's name.
        ' PositionUnits converts between SelectedIndex and the enum with a plain integer cast.
        cmbPositionUnits.Items.Add(Misc.ApplicationZunits.mm)
        cmbPositionUnits.Items.Add(Misc.ApplicationZunits.um)
        cmbPositionUnits.Items.Add(Misc.ApplicationZunits.Mils)
        ' The index stands for the enum value, and PositionUnits casts SelectedIndex back. Items
        ' must stay in enum order: mm at 0, um at 1, Mils (the stations' default) at 2.
        cmbPositionUnits.SelectedIndex = CInt(Misc.ApplicationZunits.um)
        ' An AutoSize caption needs a different vertical offset (-4 instead of +1) for the combo
        ' box text to line up with the caption.
        If lblPositionUnits.AutoSize Then
            cmbPositionUnits.Location = New Point(lblPositionUnits.Right + 6, lblPositionUnits.Top - 4)
        Else
            cmbPositionUnits.Location = New Point(lblPositionUnits.Right + 6, lblPositionUnits.Top + 1)
        End If
        Controls.Add(cmbPositionUnits)

CheckForThermoire:
        ' A row for the phase-step delay is added when the equipment name contains "thermoire" or
        ' equals either Thermoire value. Any other equipment jumps to the DFP check.
        If Not (AnalysisEngine.singleton.Equipment.ToString.ToLower.Contains("thermoire") _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Thermoire) _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Thermoire_XY)) Then
            GoTo CheckFordfp
        End If
        lblDelayPerPhaseStep = New Label()
        lblDelayPerPhaseStep.AutoSize = False
        lblDelayPerPhaseStep.Width = LEFT_CAPTION_WIDTH
        lblDelayPerPhaseStep.TextAlign = ContentAlignment.MiddleRight
        ' Stacks under the position-units row when it exists, otherwise under the recipe row.
        If lblPositionUnits IsNot Nothing Then
            lblDelayPerPhaseStep.Location = New Point(lblPositionUnits.Left, lblPositionUnits.Bottom + 12)
        Else
            lblDelayPerPhaseStep.Location = New Point(lblDefaultRecipeFile.Left, lblDefaultRecipeFile.Bottom + 12)
        End If
        lblDelayPerPhaseStep.Text = "Delay per phase step (ms)"
        Controls.Add(lblDelayPerPhaseStep)
        ' The range is 10 to 10000 ms, starting at 250. The DelayPerPhaseStep setter enforces the
        ' same bounds with its own messages.
        nudDelayPerPhaseStep = New NumericUpDown() With {
            .Maximum = 10 * 1000,
            .Minimum = 10,
            .Width = 60,
            .Value = 250
        }
        nudDelayPerPhaseStep.Location = New Point(lblDelayPerPhaseStep.Right + 6, lblDelayPerPhaseStep.Top + 3)
        Controls.Add(nudDelayPerPhaseStep)
        ' Without the internal license the camera-exposures pair is never created, and the
        ' CameraExposures property throws.
        If LicenseCheck.VelmeRel_Internal_License Then
            lblCameraExposures = New Label() With {
                .Width = LEFT_CAPTION_WIDTH,
                .TextAlign = ContentAlignment.MiddleRight,
                .Location = New Point(lblDelayPerPhaseStep.Left, lblDelayPerPhaseStep.Bottom + 12),
                .Text = "Camera Exposures"
            }
            Controls.Add(lblCameraExposures)
            nudCameraExposures = New NumericUpDown() With {
                .Minimum = 1,
                .Maximum = 10,
                .Width = 50,
                .Location = New Point(lblCameraExposures.Right + 6, lblCameraExposures.Top + 3)
            }
            Controls.Add(nudCameraExposures)
        End If
        ' Skips the DFP block, so thermoire equipment never also gets the saved-intensity-images
        ' row.
        GoTo LayoutChkCloseAllWindowsOnAcquire

CheckFordfp:
        If Not AnalysisEngine.singleton.Equipment.ToString.ToLower.Contains("dfp") Then
            GoTo LayoutChkCloseAllWindowsOnAcquire
        End If

        ' Anchored under the recipe caption, so this row relies on the recipe row having been
        ' built.
        lblDfpSavedIntensityImages = New Label() With {
            .Text = "Saved intensity images",
            .Width = LEFT_CAPTION_WIDTH,
            .TextAlign = ContentAlignment.MiddleRight,
            .Location = New Point(lblDefaultRecipeFile.Left, lblDefaultRecipeFile.Bottom + 16)
            }
        Controls.Add(lblDfpSavedIntensityImages)
        cmbDfpSavedIntensityImages = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Items must be added in the enum's numeric order, because the DfpSavedIntensityImages
        ' property maps SelectedIndex to and from the enum by integer cast. FromCamelCase changes
        ' only the displayed text.
        cmbDfpSavedIntensityImages.Items.Add(UserConfiguration.DfpSavedIntensityImagesValue.None.ToString)
        cmbDfpSavedIntensityImages.Items.Add(UserConfiguration.DfpSavedIntensityImagesValue.LowQuality.ToString.FromCamelCase())
        cmbDfpSavedIntensityImages.Items.Add(UserConfiguration.DfpSavedIntensityImagesValue.HighQuality.ToString.FromCamelCase())
        cmbDfpSavedIntensityImages.Items.Add(UserConfiguration.DfpSavedIntensityImagesValue.FullQuality.ToString.FromCamelCase())
        ' Starts at index 0, the None entry.
        cmbDfpSavedIntensityImages.SelectedIndex = 0
        cmbDfpSavedIntensityImages.Location = New Point(lblDfpSavedIntensityImages.Right + 6, lblDfpSavedIntensityImages.Top + 1)
        Controls.Add(cmbDfpSavedIntensityImages)

LayoutChkCloseAllWindowsOnAcquire:
        ' This check box is created for every equipment. That is why CloseAllWindowsOnAcquire has
        ' no Nothing guard.
        chkCloseAllWindowsOnAcquire = New CheckBox() With {
            .AutoSize = True,
            .Text = "Close All Windows On Acquire",
            .Checked = True
        }
        Controls.Add(chkCloseAllWindowsOnAcquire)

        ' Puts the check box 16 pixels below the lowest equipment-specific row: camera exposures,
        ' then phase-step delay, then saved intensity images, and finally position units.
        If lblDelayPerPhaseStep IsNot Nothing Then
            If lblCameraExposures IsNot Nothing Then
                chkCloseAllWindowsOnAcquire.Location = New Point(lblCameraExposures.Left, lblCameraExposures.Bottom + 16)
            Else
                chkCloseAllWindowsOnAcquire.Location = New Point(lblDelayPerPhaseStep.Left, lblDelayPerPhaseStep.Bottom + 16)
            End If
        ElseIf lblDfpSavedIntensityImages IsNot Nothing Then
            chkCloseAllWindowsOnAcquire.Location = New Point(lblDfpSavedIntensityImages.Left, lblDfpSavedIntensityImages.Bottom + 16)
        Else
            chkCloseAllWindowsOnAcquire.Location = New Point(lblPositionUnits.Left, lblPositionUnits.Bottom + 16)
        End If


CheckForAnimated:
        ' Only the two animated kinds skip the graph check boxes. Cheetah equipment, which has no
        ' recipe row, still gets them.
        If (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Animated_XY) _
                Or (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Animated_Z) Then
            GoTo FinishLayout
        End If

        ' For all other Equipment, but animated
        chkInclude3DGraphTabInResultWindow = New CheckBox() With {
            .Checked = True,
            .AutoSize = True,
            .Text = "Include '3D Graph' tab in Result window"
        }
        Controls.Add(chkInclude3DGraphTabInResultWindow)
        ' Each graph check box is placed 12 pixels below the one before, under the close-windows
        ' check box.
        chkInclude3DGraphTabInResultWindow.Location = New Point(chkCloseAllWindowsOnAcquire.Left,
                                                                chkCloseAllWindowsOnAcquire.Bottom + 12)
        chkShowGraphAxesInPixels = New CheckBox() With {
            .AutoSize = True,
            .Text = "Show graph axes in pixels"
        }
        Controls.Add(chkShowGraphAxesInPixels)
        chkShowGraphAxesInPixels.Location = New Point(chkInclude3DGraphTabInResultWindow.Left,
                                                      chkInclude3DGraphTabInResultWindow.Bottom + 12)

FinishLayout:
        ' The width defaults to 250 when no recipe row exists. Otherwise it is 24 pixels past the
        ' Clear button, 535 with the sizes above.
        Dim RIGHT_MARGIN As Integer = 250
        Dim diffFormDlgHeight As Integer
        If btnClearDefaultRecipeFile IsNot Nothing Then
            RIGHT_MARGIN = btnClearDefaultRecipeFile.Right + 24
        End If

        ' The height leaves 60 pixels below the last row. The graph check box is the last row
        ' whenever it exists.
        diffFormDlgHeight = chkCloseAllWindowsOnAcquire.Bottom + 60
        If chkShowGraphAxesInPixels IsNot Nothing Then
            diffFormDlgHeight = chkShowGraphAxesInPixels.Bottom + 60
        End If

        ' ClientSize is set only after every control is placed, because both dimensions are read
        ' from the final control positions.
        ClientSize = New Size(RIGHT_MARGIN, diffFormDlgHeight)
    End Sub


    ''' <summary>
    ''' Opens the recipe load dialog. An empty or whitespace result leaves the current selection
    ''' unchanged. Unlike the DefaultRecipeFile setter, this handler makes no existence check.
    ''' </summary>
    Private Sub btnSetDefaultRecipeFile_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim recipefile As String = RecipeTool.LaunchLoadDialog("Select Default Recipe File", "", "")
        If String.IsNullOrWhiteSpace(recipefile) Then
            Return
        End If
        ' The display is updated the same way as in the constructor and setter: full path in Tag,
        ' name in Text, directory in the tooltip.
        txtDefaultRecipeFile.Tag = recipefile
        txtDefaultRecipeFile.Text = IO.Path.GetFileName(CStr(txtDefaultRecipeFile.Tag))
        mToolTip.SetToolTip(txtDefaultRecipeFile, IO.Path.GetDirectoryName(CStr(txtDefaultRecipeFile.Tag)))
        btnClearDefaultRecipeFile.Enabled = True
    End Sub
    ''' <summary>
    ''' Clears the selection only in the dialog, and disables Clear until a file is chosen again.
    ''' UserConfiguration is not touched here.
    ''' </summary>
    Private Sub btnClearDefaultRecipeFile_Click(ByVal sender As Object, ByVal e As EventArgs)
        txtDefaultRecipeFile.Tag = Nothing
        txtDefaultRecipeFile.Text = String.Empty
        mToolTip.SetToolTip(txtDefaultRecipeFile, String.Empty)
        btnClearDefaultRecipeFile.Enabled = False
    End Sub

    ''' <summary>
    ''' Reads and writes the full path kept in the text box's Tag. Both accessors throw on equipment
    ''' whose recipe row was skipped.
    ''' </summary>
    Public Property DefaultRecipeFile As String
        Get
            If txtDefaultRecipeFile Is Nothing Then
                Throw New Exception("DefaultRecipe is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return CStr(txtDefaultRecipeFile.Tag)
        End Get
        Set(ByVal value As String)
            If txtDefaultRecipeFile Is Nothing Then
                Throw New Exception("DefaultRecipe is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            ' A null, empty or whitespace value clears the selection just as the Clear button
            ' does.
            If String.IsNullOrWhiteSpace(value) Then
                txtDefaultRecipeFile.Tag = Nothing
                txtDefaultRecipeFile.Text = String.Empty
                mToolTip.SetToolTip(txtDefaultRecipeFile, String.Empty)
                btnClearDefaultRecipeFile.Enabled = False
            Else
                ' A non-empty value must name an existing file. Otherwise the setter throws with
                ' the full path in the message and leaves the current selection as it was.
                If Not IO.File.Exists(value) Then
                    Throw New Exception(
                    (("The specified DefaultRecipeFile" + vbLf + vbLf) _
                    + value) _
                    + (vbLf + vbLf + "does not exist."))
                End If
                txtDefaultRecipeFile.Tag = value
                txtDefaultRecipeFile.Text = IO.Path.GetFileName(CStr(txtDefaultRecipeFile.Tag))
                mToolTip.SetToolTip(txtDefaultRecipeFile, IO.Path.GetDirectoryName(CStr(txtDefaultRecipeFile.Tag)))
                btnClearDefaultRecipeFile.Enabled = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the combo box index directly to the enum value. It throws on equipment whose name
    ''' contains "dfp", because that row is never built.
    ''' </summary>
    Public Property PositionUnits As Misc.ApplicationZunits
        Get
            If cmbPositionUnits Is Nothing Then
                Throw New Exception("PositionUnits is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return CType(cmbPositionUnits.SelectedIndex, Misc.ApplicationZunits)
        End Get
        Set(ByVal value As Misc.ApplicationZunits)
            If cmbPositionUnits Is Nothing Then
                Throw New Exception("PositionUnits is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            ' A value whose integer lies outside 0 to 2 is rejected by ComboBox.SelectedIndex with
            ' an ArgumentOutOfRangeException.
            cmbPositionUnits.SelectedIndex = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Exposes the phase-step delay in milliseconds. It exists only on thermoire equipment.
    ''' </summary>
    Public Property DelayPerPhaseStep As Integer
        Get
            If nudDelayPerPhaseStep Is Nothing Then
                Throw New Exception("DelayPerPhaseStep is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return Convert.ToInt32(nudDelayPerPhaseStep.Value)
        End Get
        Set(ByVal value As Integer)
            If nudDelayPerPhaseStep Is Nothing Then
                Throw New Exception("DelayPerPhaseStep is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            ' The bounds are checked here so an out-of-range value gets a readable message instead
            ' of the NumericUpDown's own exception. For example, 5 fails with "cannot be less than
            ' 10".
            If value < nudDelayPerPhaseStep.Minimum Then
                Throw New Exception("DelayPerPhaseStep cannot be less than " & Convert.ToInt32(nudDelayPerPhaseStep.Minimum))
            End If
            If value > nudDelayPerPhaseStep.Maximum Then
                Throw New Exception("DelayPerPhaseStep cannot be greater than " & Convert.ToInt32(nudDelayPerPhaseStep.Maximum))
            End If
            nudDelayPerPhaseStep.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Available only on thermoire equipment with the internal license. The message names the
    ''' configuration rather than the equipment, because the license decides whether the row exists.
    ''' </summary>
    Public Property CameraExposures As Integer
        Get
            If nudCameraExposures Is Nothing Then
                Throw New Exception("CameraExposures is not supported in the current configuration.")
            End If
            Return Convert.ToInt32(nudCameraExposures.Value)
        End Get
        Set(ByVal value As Integer)
            If nudCameraExposures Is Nothing Then
                Throw New Exception("CameraExposures is not supported in the current configuration.")
            End If
            ' Values are limited to 1 through 10, matching the control's Minimum and Maximum.
            If value < nudCameraExposures.Minimum Then
                Throw New Exception("CameraExposures cannot be less than " & Convert.ToInt32(nudCameraExposures.Minimum))
            End If
            If value > nudCameraExposures.Maximum Then
                Throw New Exception("CameraExposures cannot be greater than " & Convert.ToInt32(nudCameraExposures.Maximum))
            End If
            nudCameraExposures.Value = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the enum value at the selected index. It exists only on equipment whose name
    ''' contains "dfp" and not "thermoire".
    ''' </summary>
    Public Property DfpSavedIntensityImages As UserConfiguration.DfpSavedIntensityImagesValue
        Get
            If cmbDfpSavedIntensityImages Is Nothing Then
                Throw New Exception("DfpSavedIntensityImages is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return CType(cmbDfpSavedIntensityImages.SelectedIndex, UserConfiguration.DfpSavedIntensityImagesValue)
        End Get
        Set(ByVal value As UserConfiguration.DfpSavedIntensityImagesValue)
            If cmbDfpSavedIntensityImages Is Nothing Then
                Throw New Exception("DfpSavedIntensityImages is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            ' Casting back to an index relies on the items having been added in enum order, so a
            ' value outside 0 to 3 is rejected by the combo box.
            cmbDfpSavedIntensityImages.SelectedIndex = CInt(value)
        End Set
    End Property

    Public Property CloseAllWindowsOnAcquire As Boolean
        Get
            Return chkCloseAllWindowsOnAcquire.Checked
        End Get
        Set(ByVal value As Boolean)
            chkCloseAllWindowsOnAcquire.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Missing only on Animated_XY and Animated_Z equipment. The same holds for
    ''' ShowGraphAxesInPixels below.
    ''' </summary>
    Public Property Include3DGraphTabInResultWindow As Boolean
        Get
            If chkInclude3DGraphTabInResultWindow Is Nothing Then
                Throw New Exception("Include3DGraphTabInResultWindow is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return chkInclude3DGraphTabInResultWindow.Checked
        End Get
        Set(ByVal value As Boolean)
            If chkInclude3DGraphTabInResultWindow Is Nothing Then
                Throw New Exception("Include3DGraphTabInResultWindow is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            chkInclude3DGraphTabInResultWindow.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The check box starts unchecked, unlike the 3D graph tab check box, which starts checked.
    ''' </summary>
    Public Property ShowGraphAxesInPixels As Boolean
        Get
            If chkShowGraphAxesInPixels Is Nothing Then
                Throw New Exception("ShowGraphAxesInPixels is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            Return chkShowGraphAxesInPixels.Checked
        End Get
        Set(value As Boolean)
            If chkShowGraphAxesInPixels Is Nothing Then
                Throw New Exception("ShowGraphAxesInPixels is not supported on the " + AnalysisEngine.singleton.Equipment.ToString + " equipment.")
            End If
            chkShowGraphAxesInPixels.Checked = value
        End Set
    End Property

End Class
