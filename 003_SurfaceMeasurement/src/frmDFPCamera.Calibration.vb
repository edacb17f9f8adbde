' Adds orientation editing, the DFP calibration workflow, window handling and part-tracking UI
' setup to the camera form. The orientation label's text is both what the user sees and the input
' that is parsed when the label is clicked, and it is rewritten in the same format after each
' edit. Calibration hides the recipe regions, clears every XY correction and opens the wizard.
' Afterwards it either applies the new calibration or restores or clears the old one, then puts
' the overlays and regions back. RegisterPartTrackingEvents builds the menus, layer and status
' label that the part-tracking handlers later in the file depend on.
Imports System.Deployment.Application
Imports Velmerel.StudioControls
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Algorithms
Imports VelmeRel.Algorithms.CudaWrapper
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.License
Imports VelmeRel.MotionSystems
Imports VelmeRel.PartTracking
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls
Imports ZedGraph

Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

    Private Sub tsslOrientation_Click(sender As Object, e As EventArgs)


        ' The label text has the form "Orientation - Pin 1 Loc: A,  Measured Side: B,  Interface
        ' Loc: C", as written after a successful edit. The first "-" split keeps the field list,
        ' each "," split picks one field, and each ":" split keeps its value.
        Dim OrientationInfo As String = tsslOrientation.Text.Split("-"c)(1).Trim()

        Dim Pin1LocationInfo As String = OrientationInfo.Split(","c)(0).Trim()
        ' ToCamelCase turns the spaced Pin 1 text produced by FromCamelCase back into enum-name
        ' form. Enum.Parse throws ArgumentException if the text matches no member.
        Dim Pin1LocationText As String = Pin1LocationInfo.Split(":"c)(1).Trim.ToCamelCase
        myOrientationDialog.Orientation.Pin1Location = [Enum].Parse(GetType(XYOrientation.Pin1Location_t), Pin1LocationText)

        Dim MeasuredSideInfo As String = OrientationInfo.Split(","c)(1).Trim()
        Dim MeasuredSideText As String = MeasuredSideInfo.Split(":"c)(1).Trim
        myOrientationDialog.Orientation.MeasuredSide = [Enum].Parse(GetType(XYOrientation.MeasuredSide_t), MeasuredSideText)

        Dim InterfaceLocationInfo As String = OrientationInfo.Split(","c)(2).Trim()
        Dim InterfaceLocationText As String = InterfaceLocationInfo.Split(":"c)(1).Trim()
        myOrientationDialog.Orientation.InterfaceLocation = [Enum].Parse(GetType(XYOrientation.InterfaceLocation_t), InterfaceLocationText)

        ' Changes reach the recipe and the label only on OK. Any other result leaves the recipe
        ' untouched, even though the dialog's Orientation was already loaded from the label.
        If myOrientationDialog.ShowDialog() = DialogResult.OK Then
            ' The single region edited here comes from the Tag of the orientation label.
            ' DirectCast throws if that Tag is not an AnalysisRecipeBase.
            If Not myOrientationDialog.Orientation.AllRegions Then
                Dim RecipeBase = DirectCast(tsslOrientation.Tag, AnalysisRecipeBase)
                RecipeBase.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                RecipeBase.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                RecipeBase.InterfaceLocation = myOrientationDialog.Orientation.Interfacelocation

                ' Each ProfileAcq entry holds its own copy of the region tree. The edited item is
                ' looked up by its full name inside each entry so that every copy gets the same
                ' orientation.
                If mRecipeTool.Recipe.ProfileAcq.Count > 0 Then


                    ' GetType Is compares exact types, so a subclass of Group or Roi matches
                    ' neither branch and is not copied into the ProfileAcq entries.
                    If RecipeBase.GetType Is GetType(Group) Then
                        For Each group In mRecipeTool.Recipe.ProfileAcq
                            Dim g As Group = group.GroupFromFullNameWithinRecipe(RecipeBase.FullNameWithinRecipe)
                            g.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                            g.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                            g.InterfaceLocation = myOrientationDialog.Orientation.Interfacelocation
                        Next
                    ElseIf RecipeBase.GetType Is GetType(Roi) Then
                        For Each group In mRecipeTool.Recipe.ProfileAcq
                            Dim r As Roi = group.RoiFromFullNameWithinRecipe(RecipeBase.FullNameWithinRecipe)
                            r.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                            r.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                            r.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation
                        Next
                    End If
                End If
            Else
                ' For all regions, only the direct Roi and Group children of OnDemand and of each
                ' ProfileAcq entry are collected. Items nested deeper are not reached by this
                ' query.
                Dim leaves = (From x In mRecipeTool.Recipe.OnDemand.Children Where x.GetType = GetType(Roi) Or x.GetType = GetType(Group)).ToList
                For Each child In mRecipeTool.Recipe.ProfileAcq
                    leaves.AddRange((From x In child.Children Where x.GetType = GetType(Roi) Or x.GetType = GetType(Group)).ToList)
                Next
                For Each child In leaves
                    child.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                    child.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                    child.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation
                Next
            End If
            ' The text is rebuilt in exactly the format parsed at the top of this handler, so the
            ' next click can read it back. Only Pin 1 is passed through FromCamelCase.
            tsslOrientation.Text = "Orientation - Pin 1 Loc: " & myOrientationDialog.Orientation.Pin1Location.ToString.FromCamelCase & ",  Measured Side: " & myOrientationDialog.Orientation.MeasuredSide.ToString & ",  Interface Loc: " & myOrientationDialog.Orientation.InterfaceLocation.ToString
            ' Marks the recipe as changed, in either branch.
            mRecipeTool.SetDirty()
        End If

    End Sub

    ''' <summary>
    ''' Runs the whole calibration inside Try so the idle handler stays off for the duration.
    ''' Finally turns it back on after early exits and after normal completion.
    ''' </summary>
    Private Sub tssbCalibrateDFP_Click(sender As Object, e As EventArgs)
        Globals.Singleton.ApplicationIdle.Enabled = False
        Try
            Dim parentForm As frmMain
            Dim previousXYcalibration As XYCalibration = Nothing
            Dim previousLRes As SizeF_w_length = Nothing
            ' Non-administrators get an error naming the program to restart, plus the last
            ' calibration time when one is known, and the calibration never starts.
            If Not AdministratorUser Then
                Dim msg As String
                Dim msgRestartText As String
                Select Case AnalysisEngine.singleton.Equipment
                    Case AnalysisEngine.Equipment_t.dell_ultra_sys_xl, AnalysisEngine.Equipment_t.dell_ultra_sys_xl_lite, AnalysisEngine.Equipment_t.dell_ultra_sys_xl_dfp
                        msgRestartText = "'Surface Measurement'"
                    Case Else
                        msgRestartText = "'DFP Surface Measurement'"
                End Select
                msg = "Restart " & msgRestartText & " logged in as the ENGINEER user in order to perform a calibration."
                If Not String.IsNullOrWhiteSpace(LastCalibrationDate) Then
                    msg += vbLf + vbLf + "Last calibration: " + LastCalibrationDate
                End If
                MessageBox.Show(msg,
                                "Calibration Start Error",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Only the equipment types listed here need a homed part motion system. Every other
            ' type skips this check.
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.ultra_surface_uax, AnalysisEngine.Equipment_t.dell_precision_uls_xl_uax, AnalysisEngine.Equipment_t.dell_ultra_sys_xl_uax
                    If Not DriverMgr.singleton.drv_part_motion.homed Then
                        MessageBox.Show(
                            "DFP calibration cannot be run until the motion system is homed.",
                            "Calibration Start Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
                        Exit Sub
                    End If

            End Select

            ' This code will allow us to get a full resolution 
            ' image of the projected fringes for the calibration code to use

            mRecipeTool.Layer.Visible = False

            'Grab an image without the ROI (AP and OD regions) shown in the window
            Dim rect As New NormalizedRectangleWithShapeList(False)
            ' One default rectangle replaces the recipe regions as the camera region of interest.
            ' The recipe regions are put back from mRecipeTool.Regions once the wizard is done.
            rect.Add(New NormalizedRectangleWithShape())
            DriverMgr.singleton.drv_camera().RegionOfInterest = rect

            ' The mode is set back to Standard only at the end of the normal path.
            mMode = ModeValue.CalibrateDFP
            parentForm = DirectCast(MdiParent, frmMain)

            'Keep a copy of the old xy calibration
            If ConfigMgr.singleton.XYCalibration IsNot Nothing Then
                ' A copy is taken because the shared calibration is set to Nothing below. The copy
                ' is restored only when the wizard is not saved and the internal license is
                ' present.
                previousXYcalibration = New XYCalibration(ConfigMgr.singleton.XYCalibration)
            End If
            ' The calibration wizard save the vertical lateral resolutioon is an simple array.
            ' Read it into a sizeF and return in for the Lateral resolution class
            ' This is more work to read it back as a lateral resolution.
            ' as that would need to have the equipment sensitivities read
            ' And x and y resolutions are read back from the calibration ini file.

            ' But this is much safer, but allowing vertical lateral resolution in x and y.
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.dell_precision_uls_xl_uax ' USAXL     ' Since cameras are super reliabile, we can assume we do not need to recalibrate the sensor
                    ' Always use that same setting.

                    previousLRes = New SizeF_w_length(0.00345F, 0.00345F, units.length.millimeter) ' Known sensor size: ULS XL and USAXL and 8172 cameras
                    ' LRes gets its own copy, so previousLRes keeps the value used if the
                    ' calibration is not saved.
                    mDfpCalibration.LRes = New SizeF_w_length(previousLRes)

                Case Else
                    ' Both levels must be present. Otherwise previousLRes stays Nothing and LRes
                    ' keeps whatever value the calibration object already had.
                    If UserConfiguration.Singleton.LateralResolution IsNot Nothing Then
                        If UserConfiguration.Singleton.LateralResolution.Value IsNot Nothing Then
                            previousLRes = New SizeF_w_length(UserConfiguration.Singleton.LateralResolution.Value)
                            mDfpCalibration.LRes = UserConfiguration.Singleton.LateralResolution.Value
                        End If
                    End If
            End Select

            ' The overlay, restricted pixel map and XY correction are cleared on both camera
            ' drivers and in ConfigMgr, so the wizard works on uncorrected images.
            DriverMgr.singleton.drv_camera().Overlay = Nothing
            DriverMgr.singleton.drv_camera().OverlayEnabled = False
            Globals.Singleton.RestrictedPixelMap = Nothing
            ' Turn OFF the xy calibration
            DriverMgr.singleton.drv_camera().ApplyXYCalibration = False
            DriverMgr.singleton.drv_camera().XYCalibration = Nothing
            DriverMgr.singleton.drv_camera_trigger().ApplyXYCalibration = False
            DriverMgr.singleton.drv_camera_trigger().calibration_properties = Nothing
            Globals.Singleton.CameraControlWindow.CheckForXyCalibration()
            ConfigMgr.singleton.XYCalibration = Nothing
            tsslNoXyCalibration.Visible = False

            mDfpCalibration.AlignmentGridVerticalOffsetVisible = UserConfiguration.Singleton.AlignmentGridVisible
            ' The code reads CalibrationSaved right after this call returns, so the wizard's
            ' result decides which branch below runs.
            mDfpCalibration.LaunchWizard(parentForm)

            If mDfpCalibration.CalibrationSaved Then

                ' we get a Z calibration from the wizard.
                ' It could be from the user, or from a recent calibration, or a cancellation
                ' We only set it if we have one from the user.
                Globals.Singleton.DfpZcalibration = New VolumetricCalibration(mDfpCalibration.VolumetricCalibration)

                ' The calibration wizard save the vertical lateral resolutioon is an simple array.
                ' Read it into a sizeF and return in for the Lateral resolution class
                ' This is more work to read it back as a lateral resolution.
                ' as that would need to have the equipment sensitivities read
                ' And x and y resolutions are read back from the calibration ini file.

                ' But this is much safer, but allowing vertical lateral resolution in x and y.
                UserConfiguration.Singleton.LateralResolution = New frmLateralResolution.LateralResolution(mDfpCalibration.LRes)
                ' Width and height are in millimetres per pixel, so the field of view is that
                ' value times the pixel count. For example, 0.00345 × 2000 pixels = 6.900 mm,
                ' shown with three decimals.
                Dim lres = UserConfiguration.Singleton.LateralResolution.Value.val_as(units.length.millimeter)

                tsslFieldOfView.Text = "Field Of View (mm): " & (lres.Width * myCameraResolution.Width).ToString("F3") & " x " & (lres.Height * myCameraResolution.Height).ToString("F3")

                ' The last-calibration time comes from the write time of this coefficients file
                ' under the common application data folder, not from the wizard.
                Dim volumetricCalibrationFile = New IO.FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement\coefficients0.akx_disp")

                LastCalibrationDate = volumetricCalibrationFile.LastWriteTime.ToString("yyyy.MM.dd HH:mm:ss")
                tssbCalibrateDFP.ToolTipText = "Last calibrated on" + vbLf + LastCalibrationDate
            Else
                ' This has to be done after the play key press, or the Z calibration gets changed accidently.
                If LicenseCheck.VelmeRel_Internal_License Then
                    ' On an internal license, the lateral resolution and XY calibration saved
                    ' before the wizard are restored. On any other license, the Z calibration,
                    ' lateral resolution, XY calibration and tooltip are all cleared, which leaves
                    ' the system uncalibrated.
                    If previousLRes IsNot Nothing Then
                        UserConfiguration.Singleton.LateralResolution = New frmLateralResolution.LateralResolution(previousLRes)
                    End If

                    If previousXYcalibration IsNot Nothing Then
                        ConfigMgr.singleton.XYCalibration = New XYCalibration(previousXYcalibration)
                    End If


                Else
                    Globals.Singleton.DfpZcalibration = Nothing
                    UserConfiguration.Singleton.LateralResolution = Nothing
                    ConfigMgr.singleton.XYCalibration = Nothing
                    tssbCalibrateDFP.ToolTipText = String.Empty
                End If
            End If

            ' The warning label shows whenever no XY calibration is left after either branch.
            tsslNoXyCalibration.Visible = ConfigMgr.singleton.XYCalibration Is Nothing

            'redraw the undistortion grid if it is visible....
            If ConfigMgr.singleton.XYCalibration IsNot Nothing Then
                ' When an XY calibration remains, its undistort map is drawn as a purple overlay
                ' and used as the restricted pixel map. The camera driver gets its own copy with
                ' correction on, while the trigger camera keeps XY correction off.
                DriverMgr.singleton.drv_camera().Overlay = ConfigMgr.singleton.XYCalibration.UndistortMap(Color.Purple)
                Globals.Singleton.RestrictedPixelMap = ConfigMgr.singleton.XYCalibration.UndistortMap()
                ' Turn ON the xy calibration
                DriverMgr.singleton.drv_camera().XYCalibration = New XYCalibration(ConfigMgr.singleton.XYCalibration)
                DriverMgr.singleton.drv_camera().ApplyCameraCalibration = True
                DriverMgr.singleton.drv_camera().ApplyXYCalibration = True
                DriverMgr.singleton.drv_camera().OverlayEnabled = True
                DriverMgr.singleton.drv_camera_trigger().ApplyXYCalibration = False
                DriverMgr.singleton.drv_camera_trigger().calibration_properties = Nothing
            End If




            'show the 'ROI regions' again
            mRecipeTool.Layer.Visible = True
            ' Restores the recipe regions that the single full-frame rectangle replaced before the
            ' wizard.
            DriverMgr.singleton.drv_camera().RegionOfInterest = mRecipeTool.Regions

            ' The alignment grid and live view restart only if the menu item exists and is
            ' checked.
            If tsmiAlignmentGrid IsNot Nothing AndAlso tsmiAlignmentGrid.Checked Then
                AlignmentGridVisible(True)
                StartLiveView()
            End If

            mMode = ModeValue.Standard

        Catch ex As Exception

            ' The message holds the exception text, any inner exception text and the stack trace.
            ' The End that follows the message box stops the whole application.
            Dim msg As String = "tssbCalibrateDFP_Click exception:" + ex.Message
            If ex.InnerException IsNot Nothing Then
                msg += vbLf + vbLf + "Inner Exception: " + ex.InnerException.Message

            End If
            msg += vbLf + vbLf + ex.StackTrace
            MessageBox.Show(msg,
                            "Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            End
        Finally
            Globals.Singleton.ApplicationIdle.Enabled = True
        End Try
    End Sub

    Protected Sub createDfpCalibrationFolder()
        Dim folder As String
        ' The folder is the directory part of the configured coefficients path. CreateDirectory
        ' also creates any missing parent folders.
        folder = System.IO.Path.GetDirectoryName(UserConfiguration.Singleton.CoefficientsPath)
        If Not System.IO.Directory.Exists(folder) Then
            System.IO.Directory.CreateDirectory(folder)
        End If
    End Sub


    Private Sub frmCamera_Activated(sender As Object, e As EventArgs)
        ' A maximized form is put back to normal size. The image is then centred: for a
        ' 1000-pixel-wide viewer and an 800-pixel image, the offset is (1000 − 800) / 2 = 100. The
        ' Double result is converted to Integer with banker's rounding, so 100.5 becomes 100.
        If WindowState = FormWindowState.Maximized Then
            WindowState = FormWindowState.Normal
            annvwrImageDisplay.ScrollPosition = New Point(
                (annvwrImageDisplay.Width - myCameraResolution.Width) / 2,
                (annvwrImageDisplay.Height - myCameraResolution.Height) / 2)
        End If

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Take focus manually on a mouse click, and ignore double-clicks on the title bar
        ' so the window is not maximized.

        Const WM_MOUSEACTIVATE As Integer = &H21
        Const WM_NCLBUTTONDBLCLK As Integer = &HA3
        Const HTCAPTION As Integer = 2
        Select Case m.Msg
            Case WM_MOUSEACTIVATE
                ' Focus is taken here, and the message still goes on to the base WndProc below.
                If Not Me.Focused Then
                    Me.Focus()  'Handle taking focus manually on click.
                End If
            Case WM_NCLBUTTONDBLCLK
                Select Case m.WParam.ToInt32()
                    Case HTCAPTION
                        Exit Sub    'Do nothing here to keep the title bar double-click from resizing the window.

                End Select
        End Select
        ' Every message except a caption double-click reaches the base handler.
        MyBase.WndProc(m)
    End Sub

    Private Sub CloseAllSiblings()
        Dim child As Form
        ' This form is itself among MdiChildren. It is closed along with the others unless it has
        ' a tool-window border; tool windows of either kind stay open.
        For Each child In MdiParent.MdiChildren
            Select Case child.FormBorderStyle
                Case FormBorderStyle.SizableToolWindow, FormBorderStyle.FixedToolWindow
                Case Else
                    child.Close()
            End Select

        Next
    End Sub

    Private Sub frmCamera_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        ' Only a close caused by the MDI parent closing is cancelled. The user and other reasons
        ' still close the form.
        If e.CloseReason = CloseReason.MdiFormClosing Then
            e.Cancel = True

        End If
    End Sub


    Private Sub AnnotateViewer1_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles annvwrImageDisplay.KeyUp
        Select Case e.KeyCode
            ' The search area is refreshed when an arrow key or a numeric-keypad key 1 through 9
            ' is released. Those keypad codes form one contiguous enum range.
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                Call UpdateSearchArea()
            Case Keys.NumPad1 To Keys.NumPad9
                Call UpdateSearchArea()
        End Select
    End Sub

    Private Sub SaveFullFieldImageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveFullFieldImageToolStripMenuItem.Click
        LaunchSaveFullFieldImageDialog()
    End Sub

    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles FileToolStripMenuItem.DropDownOpening
        Dim ann As AnnotationUI = annvwrImageDisplay.Annotations.ActiveAnnotation
        Dim continuous_mode As Boolean = DriverMgr.singleton.drv_camera.GrabbingContinuously

    End Sub

    Private Sub DelayTimer_Tick(sender As Object, e As EventArgs) Handles DelayTimer.Tick
        ' The timer disables itself first, so each enabling leads to exactly one
        ' ResetROIAppearance call.
        DelayTimer.Enabled = False

        Call ResetROIAppearance()
    End Sub

    ' PART TRACKING

    Public Sub RegisterPartTrackingEvents()

        Dim parentForm As frmMain = DirectCast(MdiParent, frmMain)

        ' Each call subscribes the handlers and adds the menu items, layer, status label and zoom
        ' target again.
        myPartTrackingForm = Globals.Singleton.PartTrackingForm
        AddHandler myPartTrackingForm.SaveTrackedParts, AddressOf myPartTrackingForm_SaveTrackedParts
        AddHandler myPartTrackingForm.SyntheticModelShapeChanged, AddressOf myPartTrackingForm_SyntheticModelShapeChanged
        AddHandler myPartTrackingForm.PartTrackingEnabledChanged, AddressOf myPartTrackingForm_PartTrackingEnabledChanged
        AddHandler myPartTrackingForm.SearchAreaChanged, AddressOf myPartTrackingForm_SearchAreaChanged

        tsmiPartTracking = New ToolStripMenuItem("Part Tracking")
        AddHandler tsmiPartTracking.DropDownOpening, AddressOf tsmiPartTracking_DropDownOpening
        tsmiAssignModel = tsmiPartTracking.DropDownItems.Add("Assign Model...", Nothing, AddressOf tsmiAssignModel_Click)
        tsmiTrackParts = tsmiPartTracking.DropDownItems.Add("Track Parts", Nothing, AddressOf TrackPartsContextMenuItem_Click)

        ' The separator is inserted at index 2 and then the Part Tracking item at the same index.
        ' This leaves the item at index 2 with the separator below it at index 3.
        mRecipeTool.ContextMenuStrip.Items.Insert(2, New ToolStripSeparator())
        mRecipeTool.ContextMenuStrip.Items.Insert(2, tsmiPartTracking)

        TrackedPartsLayer = New LayerAnnotation()
        TrackedPartsLayer.Name = "TrackedParts"
        ' The locked layer is moved to the front so tracked-part shapes draw above the other
        ' annotation layers.
        TrackedPartsLayer.Security = New AnnotationLock()
        annvwrImageDisplay.Annotations.Layers.Add(TrackedPartsLayer)
        annvwrImageDisplay.Annotations.ChangeAnnotationPosition(TrackedPartsLayer, ChangePositionMethod.BringToFront)


        tsslPartTracking = New ToolStripStatusLabel()
        tsslPartTracking.BorderSides = ToolStripStatusLabelBorderSides.Left
        tsslPartTracking.Text = "Part Tracking: Disabled"
        StatusStrip1.Items.Add(tsslPartTracking)


        mSearchAreaZoomTarget = New ZoomTool.ZoomTarget("Search Area", False, True)
        myZoomTool.TargetList.Add(mSearchAreaZoomTarget)

        ctxmnuModelOutline = New System.Windows.Forms.ContextMenuStrip()
        AddHandler ctxmnuModelOutline.Opening, AddressOf ctxmnuModelOutline_Opening
        ctxmnuModelOutline.Items.Add("Square bounds", Nothing, AddressOf tsmiSquareModelBounds_Click)
        ' The text of this item is rewritten each time the menu opens, and tsmiSetModel_Click
        ' chooses its action from that text.
        tsmiSetModel = ctxmnuModelOutline.Items.Add("Set model", Nothing, AddressOf tsmiSetModel_Click)
        Dim tsmiHideModel = ctxmnuModelOutline.Items.Add("Hide model", Nothing, AddressOf tsmiHideModel_Click)

    End Sub

    Private Sub ctxmnuModelOutline_Opening(sender As Object, e As EventArgs)
        ' Zero models only relabel the item in search-area selection mode. A single model is
        ' labelled by its type, and two or more models leave the previous text unchanged.
        Select Case myPartTrackingForm.PartTracker.ModelCount
            Case 0
                If myPartTrackingForm.Mode = PartTracking.frmPartTracker.ModeValue.SelectSearchArea Then
                    tsmiSetModel.Text = "Assign image model"
                End If
            Case 1
                Select Case myPartTrackingForm.PartTracker.ModelType(0)
                    Case PartTracking.PartTracker.ModelTypeValue.PerimeterPattern, PartTracking.PartTracker.ModelTypeValue.FilledPattern
                        tsmiSetModel.Text = "Set ellipse model size"
                    Case PartTracking.PartTracker.ModelTypeValue.InkedCorners, PartTracking.PartTracker.ModelTypeValue.FilledPolygon
                        tsmiSetModel.Text = "Set rectangle model size"
                    Case PartTracking.PartTracker.ModelTypeValue.Image
                        tsmiSetModel.Text = "Assign image model"
                End Select
        End Select
    End Sub

    Private Sub tsmiSquareModelBounds_Click(sender As Object, e As EventArgs)
        ' Shrinks the outline to a square on its shorter side. For example, 300 × 200 becomes 200
        ' × 200.
        If annModelOutline.Size.Width <= annModelOutline.Size.Height Then
            annModelOutline.Size = New SizeF(annModelOutline.Size.Width, annModelOutline.Size.Width)
        Else
            annModelOutline.Size = New SizeF(annModelOutline.Size.Height, annModelOutline.Size.Height)
        End If
    End Sub

    Private Sub tsmiSetModel_Click(sender As Object, e As EventArgs)
        ' Labels containing "size", such as "Set ellipse model size", set a shape model size. Any
        ' other label, including "Assign image model", acquires an image model instead.
        If tsmiSetModel.Text.ToLower().Contains("size") Then
            Try
                ' The Single outline size is converted to Integer when the Size is built. If the
                ' tracking form rejects the size, the error is shown and the outline stays in
                ' place.
                myPartTrackingForm.SetShapeModelSize(New Size(
                    annModelOutline.Size.Width,
                    annModelOutline.Size.Height))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Set Shape Model Size Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' After a successful size change, the first model is selected, the tracking form is
            ' focused, tracking is turned on and the outline is removed.
            myPartTrackingForm.SelectedModelIndex = 0
            myPartTrackingForm.Focus()
            myPartTrackingForm.PartTrackingEnabled = True

            ROISearchAreaLayer.Items.Remove(annModelOutline)
        Else
            Acquire(SpecializedPartTrackingFunctionValue.AcquireImageModel)
        End If
    End Sub

    Private Sub tsmiHideModel_Click(sender As Object, e As EventArgs)
        ROISearchAreaLayer.Items.Remove(annModelOutline)
    End Sub

    Private Sub tsmiAssignModel_Click(sender As Object, e As EventArgs)
        Dim initialShape As PartTracking.PartTracker.ShapeValue
        Dim initialSize As Size

        ' With zero models, initialShape keeps its enum default and the size is 200 × 200. With
        ' two or more models, neither is set, so an empty Size is passed.
        Select Case myPartTrackingForm.PartTracker.ModelCount
            Case 0
                'NOTE: The assign model dialog contains the 'correct' default values.
                ' Default shape/size values are only passed if there is not a discernible
                ' initial shape and size.  For the DFP camera, a discernible initial shape 
                ' and size should therefore only exist when the 'set model' button is used.
                initialSize = New Size(200, 200)
            Case 1
                Select Case myPartTrackingForm.PartTracker.ModelType(0)
                    Case PartTracking.PartTracker.ModelTypeValue.PerimeterPattern, PartTracking.PartTracker.ModelTypeValue.FilledPattern
                        ' Pattern models start as an ellipse. Image, inked-corner and polygon
                        ' models start as a rectangle.
                        initialShape = PartTracking.PartTracker.ShapeValue.Ellipse
                    Case PartTracking.PartTracker.ModelTypeValue.Image, PartTracking.PartTracker.ModelTypeValue.InkedCorners, PartTracking.PartTracker.ModelTypeValue.FilledPolygon
                        initialShape = PartTracking.PartTracker.ShapeValue.Rectangle
                End Select
                initialSize = myPartTrackingForm.PartTracker.ModelSize(0)
        End Select

        ' The chosen shape and size are passed to ShowModelOutline to draw the model outline.
        ShowModelOutline(initialShape, initialSize)
    End Sub

    Private Sub AcquireImageModelContextMenuItem_Click(sender As Object, e As EventArgs)
        ' Shares the acquisition path with the "Assign image model" branch of tsmiSetModel_Click.
        Acquire(SpecializedPartTrackingFunctionValue.AcquireImageModel)
    End Sub

    Private Sub TrackPartsContextMenuItem_Click(sender As Object, e As EventArgs)
        ' Part tracking runs through the same Acquire routine, selected by its function value.
        Acquire(SpecializedPartTrackingFunctionValue.TrackParts)
    End Sub

End Class
