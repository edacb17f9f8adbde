' Lets the user choose which DIC camera layout is in use and which lens configuration is
' installed, and optionally swap lens positions and save the change. The constructor validates the
' supplied configurations and splits them by definition into one list per layout. It builds the
' layout radio buttons and lens controls in code and preselects the last layout that has
' configurations. Switching layout points mAvailableLensConfigurations at that layout's list and
' rebuilds both the combo box and mDetails, whose entries share the combo's indexes. The
' LensConfiguration property reads the selected entry or selects one by source filename, and OK
' refuses to close until a lens is selected.
Partial Public Class frmDicCameraConfiguration
    Inherits VelmeRel.Controls.OkDialog

    ''' <summary>
    ''' Detail text for each combo box entry, kept at the same index as the cmbLenses items and
    ''' mAvailableLensConfigurations, so SelectedIndex addresses all three.
    ''' </summary>
    Private mDetails As List(Of String)
    ''' <summary>
    ''' Refers to whichever per-layout list below matches the current layout; it is assigned rather
    ''' than copied, so swaps and saves through it act on that list's configuration objects.
    ''' </summary>
    Private mAvailableLensConfigurations As List(Of VelmeRel.LensController.LensControllerConfiguration)
    ''' <summary>
    ''' Configurations whose definition is DIC3Left; filled only when left/right cameras are
    ''' present, otherwise left as Nothing.
    ''' </summary>
    Private mLeftRightLensConfigurations As List(Of VelmeRel.LensController.LensControllerConfiguration)
    ''' <summary>
    ''' Configurations whose definition is DIC3Front; filled only when front/back cameras are
    ''' present, otherwise left as Nothing.
    ''' </summary>
    Private mFrontBackLensConfigurations As List(Of VelmeRel.LensController.LensControllerConfiguration)
    ''' <summary>
    ''' Configurations whose definition is DIC3LeftRightFrontBack; filled only when both camera
    ''' pairs are present, otherwise left as Nothing.
    ''' </summary>
    Private mLeftRightFrontBackLensConfigurations As List(Of VelmeRel.LensController.LensControllerConfiguration)

    ''' <summary>
    ''' Layout currently shown; the radio click handlers compare against it to skip a rebuild when
    ''' the same layout is clicked again, and it decides which swap buttons apply.
    ''' </summary>
    Private mCurrentCameraLayout As VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum

    ''' <summary>
    ''' Message shown over a disabled layout option; the same text is used for all three options.
    ''' </summary>
    Private ToolTipText As String
    ''' <summary>
    ''' Control the tooltip is currently shown for, so MouseMove does not reshow it on every
    ''' movement and knows what to hide.
    ''' </summary>
    Private mPreviousControl As Control

    Public Sub New(ByVal HaveLeftRight As Boolean,
                   ByVal HaveFrontBack As Boolean,
                   ByVal AvailableLensConfigurations As List(Of VelmeRel.LensController.LensControllerConfiguration))
        MyBase.New()

        ' At least one camera pair must exist; otherwise no layout option could ever be enabled.
        If HaveLeftRight = False And HaveFrontBack = False Then
            Throw New Exception("HaveLeftRight and HaveFrontBack cannot both be False.")
        End If

        ' An empty list is rejected as well, because every layout filter below would come up
        ' empty.
        If AvailableLensConfigurations Is Nothing OrElse AvailableLensConfigurations.Count = 0 Then
            Throw New Exception("AvailableLensConfigurations list cannot be null.")
        End If
        ' Each configuration needs a source filename because the LensConfiguration setter matches
        ' entries by it.
        For Each Configuration As VelmeRel.LensController.LensControllerConfiguration In AvailableLensConfigurations
            If String.IsNullOrWhiteSpace(Configuration.SourceFilename) Then
                Throw New Exception("AvailableLensConfigurations must have a SourceFilename.")
            End If
        Next

        Me.Text = "DIC Configuration"
        mToolTip = New ToolTip()
        ' ShowAlways lets the tooltip appear even when the form is not the active window.
        mToolTip.ShowAlways = True
        ToolTipText = "There are no supporting lens configuration files defined."

        grpCameraLayout = New GroupBox()
        ' Disabled radio buttons raise no mouse events of their own, so the group box tracks the
        ' pointer and shows the tooltip on their behalf.
        AddHandler grpCameraLayout.MouseMove, AddressOf grpCameraLayout_MouseMove
        AddHandler grpCameraLayout.MouseLeave, AddressOf grpCameraLayout_MouseLeave
        grpCameraLayout.Text = "Camera Layout"
        grpCameraLayout.Location = New Point(20, 20)
        Me.Controls.Add(grpCameraLayout)

        rbtLeftRight = New RadioButton()
        AddHandler rbtLeftRight.Click, AddressOf rbtLeftRight_Click
        rbtLeftRight.AutoSize = True
        rbtLeftRight.Text = "Left/Right"
        rbtLeftRight.Location = New Point(14, 26)

        grpCameraLayout.Controls.Add(rbtLeftRight)
        rbtLeftRight.Enabled = HaveLeftRight
        ' Left/right is offered only when those cameras exist and at least one DIC3Left
        ' configuration does; otherwise the option is disabled.
        If HaveLeftRight Then
            mLeftRightLensConfigurations = (From x As VelmeRel.LensController.LensControllerConfiguration In AvailableLensConfigurations
                                               Where x.Definition = VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3Left).ToList()

            If mLeftRightLensConfigurations.Count > 0 Then
                ' Setting Checked here and again for the later layouts leaves the last available
                ' layout checked, because radio buttons in one group box uncheck each other.
                ' Example: with left/right and front/back configurations but no ring ones,
                ' Front/Back ends up checked and mCurrentCameraLayout is FrontBackPair.
                rbtLeftRight.Checked = True
                mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
            Else
                rbtLeftRight.Enabled = False
            End If
        End If

        rbtFrontBack = New RadioButton()
        AddHandler rbtFrontBack.Click, AddressOf rbtFrontBack_Click
        rbtFrontBack.AutoSize = True
        rbtFrontBack.Text = "Front/Back"
        ' Each option is placed 4 pixels below the previous one's bottom, so the spacing follows
        ' their auto-sized heights.
        rbtFrontBack.Location = New Point(rbtLeftRight.Left, rbtLeftRight.Bottom + 4)
        grpCameraLayout.Controls.Add(rbtFrontBack)
        rbtFrontBack.Enabled = HaveFrontBack
        If HaveFrontBack Then
            mFrontBackLensConfigurations = (From x As VelmeRel.LensController.LensControllerConfiguration In AvailableLensConfigurations
                                                    Where x.Definition = VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3Front).ToList()

            If mFrontBackLensConfigurations.Count > 0 Then
                rbtFrontBack.Checked = True
                mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
            Else
                rbtFrontBack.Enabled = False
            End If
        End If

        rbtLeftRightFrontBack = New RadioButton()
        AddHandler rbtLeftRightFrontBack.Click, AddressOf rbtLeftRightFrontBack_Click
        rbtFrontBack.AutoSize = True
        rbtLeftRightFrontBack.AutoSize = True
        rbtLeftRightFrontBack.Text = "Left/Right/Front/Back"
        rbtLeftRightFrontBack.Location = New Point(rbtFrontBack.Left, rbtFrontBack.Bottom + 4)
        grpCameraLayout.Controls.Add(rbtLeftRightFrontBack)
        ' The ring layout needs both camera pairs present.
        rbtLeftRightFrontBack.Enabled = HaveLeftRight And HaveFrontBack
        If HaveLeftRight And HaveFrontBack Then
            mLeftRightFrontBackLensConfigurations = (From x As VelmeRel.LensController.LensControllerConfiguration In AvailableLensConfigurations
                                                     Where x.Definition = VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3LeftRightFrontBack).ToList()


            If mLeftRightFrontBackLensConfigurations.Count > 0 Then
                rbtLeftRightFrontBack.Checked = True
                mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
            Else
                rbtLeftRightFrontBack.Enabled = False
            End If
        End If
        ' Converting True to Int16 gives -1 and False gives 0, so the sum is zero only when all
        ' three are disabled; for example, two enabled options give -2. Each enabled option was
        ' also checked above, so passing this test means one option is checked.
        If CType(rbtLeftRight.Enabled, Int16) +
           CType(rbtFrontBack.Enabled, Int16) +
           CType(rbtLeftRightFrontBack.Enabled, Int16) = 0 Then

            Throw New Exception("There are no AvailableLensConfigurations that support the currently available cameras.")
        End If
        ' Adding the left offset to the right edge gives the same 14-pixel margin on both sides of
        ' the widest option.
        grpCameraLayout.Width = rbtLeftRightFrontBack.Right + rbtLeftRightFrontBack.Left

        grpInstalledLenses = New GroupBox()
        ' Matches the layout group's width for now; the size is recomputed once the lens controls
        ' have been placed.
        grpInstalledLenses.Width = grpCameraLayout.Width
        grpInstalledLenses.Text = "Installed Lenses"
        grpInstalledLenses.Location = New Point(grpCameraLayout.Left, grpCameraLayout.Bottom + 24)
        Me.Controls.Add(grpInstalledLenses)

        cmbLenses = New ComboBox()
        ' SelectionChangeCommitted fires only for user selections, not when SelectedIndex is set
        ' in code, so the LensConfiguration setter repeats this handler's work.
        AddHandler cmbLenses.SelectionChangeCommitted, AddressOf cmbLenses_SelectionChangeCommitted
        cmbLenses.Width = 290
        cmbLenses.DropDownStyle = ComboBoxStyle.DropDownList
        cmbLenses.Location = New Point(14, 28)

        lblDetails = New Label()
        lblDetails.AutoSize = True
        ' Four placeholder lines make the auto-sized label tall enough for the four-line ring
        ' detail, so the swap buttons are positioned beneath that height.
        lblDetails.Text = "Line1" & ControlChars.Lf & "Line2" & ControlChars.Lf & "Line3" & ControlChars.Lf & "Line4"
        grpInstalledLenses.Controls.Add(lblDetails)
        lblDetails.Location = New Point(cmbLenses.Left, cmbLenses.Bottom + 6)
        grpInstalledLenses.Controls.Add(cmbLenses)
        btnSwapLeftAndRight = New Button()
        AddHandler btnSwapLeftAndRight.Click, AddressOf btnSwapLeftAndRight_Click
        ' Swap buttons stay disabled until a lens entry is selected, since their handlers index by
        ' SelectedIndex.
        btnSwapLeftAndRight.Enabled = False
        btnSwapLeftAndRight.AutoSize = True
        btnSwapLeftAndRight.Text = "Swap Left/Right"
        ' Placed 8 pixels under the label's placeholder height.
        btnSwapLeftAndRight.Location = New Point(cmbLenses.Left, lblDetails.Bottom + 8)
        grpInstalledLenses.Controls.Add(btnSwapLeftAndRight)

        btnSwapFrontAndBack = New Button()
        AddHandler btnSwapFrontAndBack.Click, AddressOf btnSwapFrontAndBack_Click
        btnSwapFrontAndBack.Enabled = False
        btnSwapFrontAndBack.AutoSize = True
        btnSwapFrontAndBack.Text = "Swap Front/Back"
        btnSwapFrontAndBack.Location = New Point(btnSwapLeftAndRight.Right + 12, btnSwapLeftAndRight.Top)
        grpInstalledLenses.Controls.Add(btnSwapFrontAndBack)

        ' Width is the combo's 290 plus its 14-pixel left offset on each side, giving 318; the
        ' height ends 16 pixels below the swap buttons.
        grpInstalledLenses.Size = New Drawing.Size(2 * cmbLenses.Left + cmbLenses.Width,
                                                   btnSwapLeftAndRight.Bottom + 16)

        ' The placeholder has served its layout purpose; the real text comes from mDetails once a
        ' lens is selected.
        lblDetails.Text = String.Empty
        mDetails = New List(Of String)
        ' One option is guaranteed to be checked by the test above, so this loads the combo for
        ' the preselected layout; when neither of the first two is checked, the ring option is the
        ' checked one.
        If rbtLeftRight.Checked Then
            UpdateAvailableConfigurations(VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair)
        ElseIf rbtFrontBack.Checked Then
            UpdateAvailableConfigurations(VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair)
        Else
            UpdateAvailableConfigurations(VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing)
        End If

        ' Client size is derived from the lens group, so the form fits the controls built above.
        Me.ClientSize = New Size(grpInstalledLenses.Right + 20, grpInstalledLenses.Bottom + 55)

    End Sub

    ''' <summary>
    ''' Hides any tooltip still showing when the pointer leaves the layout group.
    ''' </summary>
    Private Sub grpCameraLayout_MouseLeave(sender As Object, e As EventArgs)
        If mPreviousControl IsNot Nothing Then
            mToolTip.Hide(mPreviousControl)
            mPreviousControl = Nothing
        End If
    End Sub
    ''' <summary>
    ''' MouseMove supplies coordinates relative to the group box, which is what GetChildAtPoint
    ''' expects; the tooltip is shown only over a disabled layout option and hidden over empty space
    ''' or any other disabled child.
    ''' </summary>
    Private Sub grpCameraLayout_MouseMove(sender As Object, e As MouseEventArgs)
        Dim Control As Control
        Control = CType(sender, Control).GetChildAtPoint(e.Location)

        If Control Is Nothing Then
            If mPreviousControl IsNot Nothing Then
                mToolTip.Hide(mPreviousControl)
                mPreviousControl = Nothing
            End If
        ElseIf Not Control.Enabled Then
            If Control Is rbtLeftRight OrElse Control Is rbtFrontBack OrElse Control Is rbtLeftRightFrontBack Then
                If mPreviousControl IsNot Control Then
                    ' Shown 20 pixels below the option's top-left corner for 4000 ms; remembering
                    ' the control keeps further movement over it from restarting the tooltip.
                    mToolTip.Show(ToolTipText, Control, 0, 20, 4000)
                    mPreviousControl = Control
                End If
            Else
                If mPreviousControl IsNot Nothing Then
                    mToolTip.Hide(mPreviousControl)
                    mPreviousControl = Nothing
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' mDetails shares indexes with the combo items, so the selected index picks the matching
    ''' detail text.
    ''' </summary>
    Private Sub cmbLenses_SelectionChangeCommitted(sender As Object, e As EventArgs)
        lblDetails.Text = mDetails.Item(cmbLenses.SelectedIndex)

        ' Only the swaps that the layout has pairs for are enabled: left/right for the left/right
        ' pair, front/back for the front/back pair, and both for the ring.
        Select Case mCurrentCameraLayout
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
                btnSwapLeftAndRight.Enabled = True
                btnSwapFrontAndBack.Enabled = False
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
                btnSwapFrontAndBack.Enabled = True
                btnSwapLeftAndRight.Enabled = False
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
                btnSwapFrontAndBack.Enabled = True
                btnSwapLeftAndRight.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Callers set mCurrentCameraLayout and check the matching radio button before calling, so the
    ''' list chosen from the argument and the detail format chosen from the radio buttons agree.
    ''' </summary>
    Private Sub UpdateAvailableConfigurations(ByVal CamConfiguration As VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum)
        Select Case CamConfiguration
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
                mAvailableLensConfigurations = mLeftRightLensConfigurations
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
                mAvailableLensConfigurations = mFrontBackLensConfigurations
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
                mAvailableLensConfigurations = mLeftRightFrontBackLensConfigurations
        End Select

        ' Clearing the items resets the selection to none, so the detail label and both swap
        ' buttons are reset to match.
        cmbLenses.Items.Clear()
        mDetails.Clear()
        lblDetails.Text = String.Empty

        btnSwapLeftAndRight.Enabled = False
        btnSwapFrontAndBack.Enabled = False

        Dim Details As String
        ' Builds mDetails and the combo items in the same order, keeping their indexes aligned
        ' with mAvailableLensConfigurations.
        For Each Configuration As VelmeRel.LensController.LensControllerConfiguration In mAvailableLensConfigurations
            If rbtLeftRight.Checked Then
                Details = Me.Details(Configuration, VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair)
            ElseIf rbtFrontBack.Checked Then
                Details = Me.Details(Configuration, VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair)
            Else
                Details = Me.Details(Configuration, VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing)
            End If

            mDetails.Add(Details)
            ' Description(False) supplies the visible entry text, while the longer detail text
            ' goes to mDetails instead of the combo.
            cmbLenses.Items.Add(Configuration.Description(False))
        Next
    End Sub

    ''' <summary>
    ''' Returns one LF-separated line per lens position with that controller's manufacturer and
    ''' serial number: two lines for a pair and four for the ring; any other layout value yields an
    ''' empty string.
    ''' </summary>
    Private Function Details(ByVal Configuration As VelmeRel.LensController.LensControllerConfiguration,
                             ByVal CamConfiguration As VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum) As String
        Dim Controller As VelmeRel.LensController.LensControllerProperties
        Dim Result As String = String.Empty

        Select Case CamConfiguration
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Left)
                Result = "Left: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1 & ControlChars.Lf
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Right)
                Result = Result & "Right: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Front)
                Result = "Front: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1 & ControlChars.Lf
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Back)
                Result = Result & "Back: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1
            Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Left)
                Result = "Left: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1 & ControlChars.Lf
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Right)
                Result = Result & "Right: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1 & ControlChars.Lf
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Front)
                Result = Result & "Front: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1 & ControlChars.Lf
                Controller = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Back)
                Result = Result & "Back: " & Controller.Manufacturer1.ToString & " SN " & Controller.SerialNumber1
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Reading returns the configuration at the combo's selection; OK_Button_Click makes sure a
    ''' selection exists before the dialog closes.
    ''' </summary>
    Public Property LensConfiguration As VelmeRel.LensController.LensControllerConfiguration
        Get
            Return mAvailableLensConfigurations(cmbLenses.SelectedIndex)
        End Get
        Set(ByVal Value As VelmeRel.LensController.LensControllerConfiguration)
            ' The selection is cleared first, so Nothing leaves the dialog with no lens selected,
            ' and any exception below also leaves it cleared.
            cmbLenses.SelectedIndex = -1
            If Value IsNot Nothing Then
                If String.IsNullOrWhiteSpace(Value.SourceFilename) Then
                    Throw New Exception("LensConfiguration must have a SourceFilename.")
                End If
                ' The file must exist on disk, not merely be named.
                If Not IO.File.Exists(Value.SourceFilename) Then
                    Throw New Exception("LensConfiguration source file does not exist.")
                End If
                ' The definition decides the layout; a definition whose layout option is disabled
                ' is rejected, as is any other definition.
                Select Case Value.Definition
                    Case VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3Left
                        If rbtLeftRight.Enabled = False Then
                            Throw New Exception("LensConfiguration definition (" & Value.Definition.ToString & ") is not compatible with the DIC cameras currently available.")
                        End If
                        rbtLeftRight.Checked = True
                        mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
                    Case VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3Front
                        If rbtFrontBack.Enabled = False Then
                            Throw New Exception("LensConfiguration definition (" & Value.Definition.ToString & ") is not compatible with the DIC cameras currently available.")
                        End If
                        rbtFrontBack.Checked = True
                        mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
                    Case VelmeRel.LensController.LensControllerConfiguration.DefinitionValue.DIC3LeftRightFrontBack
                        If rbtLeftRightFrontBack.Enabled = False Then
                            Throw New Exception("LensConfiguration definition (" & Value.Definition.ToString & ") is not compatible with the DIC cameras currently available.")
                        End If
                        rbtLeftRightFrontBack.Checked = True
                        mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
                    Case Else
                        Throw New Exception("LensConfiguration definition (" & Value.Definition.ToString & ") is not compatible with the DIC3 module.")
                End Select

                ' Rebuilds the list even when the layout is unchanged, then selects the first
                ' entry whose SourceFilename equals the given one; with no match the selection
                ' stays at -1 and the swap buttons stay disabled.
                UpdateAvailableConfigurations(mCurrentCameraLayout)
                For Index As Int32 = 0 To mAvailableLensConfigurations.Count - 1
                    If mAvailableLensConfigurations.Item(Index).SourceFilename = Value.SourceFilename Then
                        cmbLenses.SelectedIndex = Index
                        Exit For
                    End If
                Next

                ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the
                ' detail text and swap buttons are updated here instead.
                If cmbLenses.SelectedIndex >= 0 Then
                    lblDetails.Text = mDetails.Item(cmbLenses.SelectedIndex)

                    Select Case mCurrentCameraLayout
                        Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
                            btnSwapLeftAndRight.Enabled = True
                            btnSwapFrontAndBack.Enabled = False
                        Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
                            btnSwapFrontAndBack.Enabled = True
                            btnSwapLeftAndRight.Enabled = False
                        Case VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
                            btnSwapFrontAndBack.Enabled = True
                            btnSwapLeftAndRight.Enabled = True
                    End Select
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilding only on a real change keeps the current lens selection when the already-checked
    ''' layout is clicked again.
    ''' </summary>
    Private Sub rbtLeftRight_Click(sender As Object, e As EventArgs)
        If Me.mCurrentCameraLayout <> VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair Then
            mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightPair
            UpdateAvailableConfigurations(mCurrentCameraLayout)
        End If
    End Sub
    Private Sub rbtFrontBack_Click(sender As Object, e As EventArgs)
        If Me.mCurrentCameraLayout <> VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair Then
            mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.FrontBackPair
            UpdateAvailableConfigurations(mCurrentCameraLayout)
        End If
    End Sub
    Private Sub rbtLeftRightFrontBack_Click(sender As Object, e As EventArgs)
        If Me.mCurrentCameraLayout <> VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing Then
            mCurrentCameraLayout = VelmeRel.Engine.Drivers.ICameraDriver.DICCameraGroupEnum.LeftRightFrontBackRing
            UpdateAvailableConfigurations(mCurrentCameraLayout)
        End If
    End Sub

    ''' <summary>
    ''' Reachable only with a selection, because the button is enabled only after one. After
    ''' confirmation the two controllers exchange Location values, the configuration is saved, and
    ''' the detail text is rebuilt.
    ''' </summary>
    Private Sub btnSwapLeftAndRight_Click(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure?", "Confirm Swap Left/Right", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
            Return
        End If

        Dim Configuration As VelmeRel.LensController.LensControllerConfiguration
        Configuration = mAvailableLensConfigurations.Item(cmbLenses.SelectedIndex)

        Dim LeftController As VelmeRel.LensController.LensControllerProperties
        Dim RightController As VelmeRel.LensController.LensControllerProperties

        LeftController = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Left)
        RightController = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Right)
        LeftController.Location = VelmeRel.LensController.LensControllerProperties.LensLocation.Right
        RightController.Location = VelmeRel.LensController.LensControllerProperties.LensLocation.Left

        ' Save persists the swapped locations before the display is refreshed.
        Configuration.Save()

        Dim Details As String
        ' Detail text is regenerated and stored back at the same index, so reselecting this entry
        ' later shows the swapped order.
        Details = Me.Details(Configuration, mCurrentCameraLayout)

        mDetails.Item(cmbLenses.SelectedIndex) = Details
        lblDetails.Text = Details
    End Sub

    ''' <summary>
    ''' Same steps as the left/right swap, applied to the front and back controllers.
    ''' </summary>
    Private Sub btnSwapFrontAndBack_Click(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure?", "Confirm Swap Front/Back", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
            Return
        End If

        Dim Configuration As VelmeRel.LensController.LensControllerConfiguration
        Configuration = mAvailableLensConfigurations.Item(cmbLenses.SelectedIndex)

        Dim FrontController As VelmeRel.LensController.LensControllerProperties
        Dim BackController As VelmeRel.LensController.LensControllerProperties

        FrontController = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Front)
        BackController = Configuration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.Back)
        FrontController.Location = VelmeRel.LensController.LensControllerProperties.LensLocation.Back
        BackController.Location = VelmeRel.LensController.LensControllerProperties.LensLocation.Front

        Configuration.Save()

        Dim Details As String
        Details = Me.Details(Configuration, mCurrentCameraLayout)

        mDetails.Item(cmbLenses.SelectedIndex) = Details
        lblDetails.Text = Details
    End Sub

    ''' <summary>
    ''' Keeps the dialog open until a lens is selected, so LensConfiguration can be read once it
    ''' closes with OK.
    ''' </summary>
    Protected Overrides Sub OK_Button_Click(sender As Object, e As EventArgs)
        If cmbLenses IsNot Nothing AndAlso cmbLenses.SelectedIndex < 0 Then
            MessageBox.Show("Select the currently installed lenses.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        MyBase.OK_Button_Click(sender, e)
    End Sub
End Class
