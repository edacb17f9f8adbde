' Runs the main window's menu and tool-window commands: enabling or disabling the menu, removing
' gratings, toggling tool windows, measuring lens focus, loading simulated camera images, checking
' required metadata and passing idle-timer events to the UI thread. Most handlers act on whichever
' camera form exists, testing the standard form first, then the DFP form, then the DIC form, so
' the first non-null one wins. State is shared through the UserConfiguration, GratingCollection,
' Globals and DriverMgr singletons rather than passed between methods.
' InitializeCameraControlWindow has to run before the camera-control menu handler or any
' brightness update, since both use the myCameraControl instance it creates.
Option Strict On
Option Explicit On

Imports VelmeRel.Algorithms
Imports System.IO
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports System.Security.Cryptography
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports System.Windows.Forms.ComponentModel
Imports VelmeRel.Utility.units
Imports Atalasoft.Imaging.WinControls
Imports Microsoft.Win32
Imports VelmeRel.Controls.VB
Imports VelmeRel.View
Imports Atalasoft.Imaging
Imports SurfaceAnalysis
Imports VelmeRel.Processing
Imports VelmeRel.Utility
Imports SurfaceMeasurement.IsmOutOfSpecMotionHandler
Imports VelmeRel.UI.VB
Imports VelmeRel.View.VB

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member variables"

#End Region

#Region "Main form menu"
    ''' <summary>
    ''' Switches every top-level menu on or off at once. The two thermal profiler items are
    ''' null-checked, so this works whether or not they were created.
    ''' </summary>
    Public Sub EnableMainMenu(ByVal Enabled As Boolean)
        FileToolStripMenuItem.Enabled = Enabled
        ToolsToolStripMenuItem.Enabled = Enabled
        If (tsmiThermalProfiler IsNot Nothing) Then tsmiThermalProfiler.Enabled = Enabled
        ' The Ctrl+T shortcut is assigned only while the menu is enabled and cleared to Keys.None
        ' otherwise, so the shortcut is tied to the same state as the menu.
        If (tsmiThermalProfilerOpen IsNot Nothing) Then
            If (Enabled) Then
                tsmiThermalProfilerOpen.ShortcutKeys = Keys.Control Or Keys.T
            Else
                tsmiThermalProfilerOpen.ShortcutKeys = Keys.None
            End If
        End If
        WindowToolStripMenuItem.Enabled = Enabled
        HelpToolStripMenuItem.Enabled = Enabled
    End Sub

    ''' <summary>
    ''' Shows a dialog that lists a copy of the grating collection without the active grating, so
    ''' the grating in use cannot be chosen for removal.
    ''' </summary>
    Private Sub RemoveGratingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveGratingToolStripMenuItem.Click
        Dim frmGrating As New frmGrating
        Dim gratings As New List(Of VelmeRel.Algorithms.Grating)(GratingCollection.Singleton)
        Dim gratingIndex = GratingCollection.Singleton.IndexWithSerialNumber(UserConfiguration.Singleton.Grating)
        ' IndexWithSerialNumber returns -1 when the configured serial number is not in the
        ' collection, and then nothing is dropped from the list.
        If gratingIndex > -1 Then gratings.RemoveAt(gratingIndex)
        frmGrating.Gratings = gratings
        frmGrating.DefineBy = VelmeRel.Algorithms.Grating.GratingDefinition.bySerialNum
        frmGrating.Text += " (Active grating not listed)"
        ' The collection is changed and saved to disk only when the user confirms with OK.
        ' Cancelling leaves it untouched.
        If frmGrating.ShowDialog() = DialogResult.OK Then
            GratingCollection.Singleton.Remove(frmGrating.SelectedGrating)
            GratingCollection.Singleton.Save()
        End If
    End Sub

    Private Sub ManageGratingsToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles ManageGratingsToolStripMenuItem.DropDownOpening
        ' Removal is offered only when more than one grating is defined by serial number. With one
        ' or none the item is disabled, so the last such grating cannot be removed from this menu.
        If GratingCollection.Singleton.FindAllDefinedBy(VelmeRel.Algorithms.Grating.GratingDefinition.bySerialNum).Count > 1 Then
            RemoveGratingToolStripMenuItem.Enabled = True
        Else
            RemoveGratingToolStripMenuItem.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Sends the menu item's checked state to the standard camera form, or to the DFP form if that
    ''' is the one that exists. The DIC form is not affected.
    ''' </summary>
    Private Sub AccuracyCheckToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AccuracyCheckToolStripMenuItem.Click
        If myCameraForm IsNot Nothing Then
            myCameraForm.AccuracyCheckModeEnabled = AccuracyCheckToolStripMenuItem.Checked
        ElseIf myDFPCameraForm IsNot Nothing Then
            myDFPCameraForm.AccuracyCheckModeEnabled = AccuracyCheckToolStripMenuItem.Checked
        End If
    End Sub

    ''' <summary>
    ''' Brings forward the first camera form that exists. If none exists, nothing happens.
    ''' </summary>
    Private Sub CameraToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CameraToolStripMenuItem.Click
        If myCameraForm IsNot Nothing Then
            myCameraForm.Activate()
        ElseIf myDFPCameraForm IsNot Nothing Then
            myDFPCameraForm.Activate()
        ElseIf myDICCameraForm IsNot Nothing Then
            myDICCameraForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Three-way toggle: show the window if hidden, hide it if it is already the active MDI child,
    ''' otherwise bring it to the front. The other tool-window handlers use the same pattern.
    ''' </summary>
    Private Sub CameraControlToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CameraControlToolStripMenuItem.Click
        If Not myCameraControl.Visible Then
            myCameraControl.Show()
        ElseIf Me.ActiveMdiChild Is myCameraControl Then
            myCameraControl.Hide()
        Else
            myCameraControl.Activate()
        End If
    End Sub

    Private Sub tsmiProjectorPositionControl_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Globals.Singleton.DfpProjectorPositionControl.Visible Then
            Globals.Singleton.DfpProjectorPositionControl.Show()
        ElseIf Me.ActiveMdiChild Is Globals.Singleton.DfpProjectorPositionControl Then
            Globals.Singleton.DfpProjectorPositionControl.Hide()
        Else
            Globals.Singleton.DfpProjectorPositionControl.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Creates the single camera-control window and stores it in Globals, so other code reaches the
    ''' same instance as myCameraControl.
    ''' </summary>
    Private Sub InitializeCameraControlWindow()
        Globals.Singleton.CameraControlWindow = New frmCameraControl()
        myCameraControl = Globals.Singleton.CameraControlWindow
        ' With HideOnClose set, closing the window hides it instead of disposing it, so the toggle
        ' handler can show it again.
        myCameraControl.HideOnClose = True
        AddHandler myCameraControl.BrightnessParameterUpdated, AddressOf myCameraControl_BrightnessParameterUpdated

        myCameraControl.MdiParent = Me

        'Set initial camera settings
        myCameraControl.ColorDarkPixels = UserConfiguration.Singleton.ColorDarkPixels
        myCameraControl.ColorSaturatedPixels = UserConfiguration.Singleton.ColorSaturatedPixels

        ' The second exposure is loaded only for DIC equipment whose camera driver reports the
        ' two-camera group. Other setups use only the first exposure.
        myCameraControl.Exposure = UserConfiguration.Singleton.Iris
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.TriMeasureDIC,
                 AnalysisEngine.Equipment_t.TriMeasureMultiDIC
                If DriverMgr.singleton.drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.twoCamerasGroup Then
                    myCameraControl.Exposure2 = UserConfiguration.Singleton.Iris2
                End If
        End Select

        'Only enable the gain value if the internal license is enabled
        'Gain support is only enabled for select cameras
        If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License() And myCameraControl.GainSupported Then
            myCameraControl.Gain = UserConfiguration.Singleton.Gain
        End If
    End Sub

    ''' <summary>
    ''' Writes the exposure to the status label of the first camera form that exists. Percent 42.36
    ''' shows as "Camera Exposure: 42.4%".
    ''' </summary>
    Private Sub myCameraControl_BrightnessParameterUpdated(ByVal sender As Object, ByVal Percent As Single, ByVal Percent2 As Single?)
        Dim exposureText = "Camera Exposure: " & Percent.ToString("F1") & "%"
        If (myCameraForm IsNot Nothing) Then
            myCameraForm.tsslCameraIris.Text = exposureText
        ElseIf (myDFPCameraForm IsNot Nothing) Then
            myDFPCameraForm.tsslCameraIris.Text = exposureText
        ElseIf (myDICCameraForm IsNot Nothing) Then
            ' Only the DIC form uses the optional second value. With Percent2 set it shows both
            ' pairs, for example "Camera Exposure L/R: 42.4%, F/B: 57.0%".
            If (Percent2 IsNot Nothing) Then
                exposureText = "Camera Exposure L/R: " & Percent.ToString("F1") & "%, F/B: " & Percent2.Value.ToString("F1") & "%"
            End If
            myDICCameraForm.tsslCameraIris.Text = exposureText
        End If
    End Sub

    ''' <summary>
    ''' Grabs ExposureCount frames, computes a focus value for each, and reports the mean and the
    ''' spread back to the lens control that raised the event (the sender).
    ''' </summary>
    Private Sub CameraLensControl_CalculateFocusIndicatorValue(ByVal sender As Object, ByVal ExposureCount As Integer)
        Dim focusIndexValues As New List(Of Integer)

        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.TriMeasureDIC,
                 AnalysisEngine.Equipment_t.TriMeasureMultiDIC
                ' Index picks the image from the grabbed set that belongs to the sending lens
                ' control. The right camera uses 1. The front camera uses 2 only in the two-camera
                ' group and otherwise stays at the Integer default, 0. The back camera uses 3 in
                ' the two-camera group and 1 otherwise.
                Dim Index As Integer
                If (sender Is Globals.Singleton.DicRightCameraLensControl) Then
                    Index = 1
                ElseIf (sender Is Globals.Singleton.DicFrontCameraLensControl) Then
                    If (DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.twoCamerasGroup) Then
                        Index = 2
                    End If
                ElseIf (sender Is Globals.Singleton.DicBackCameraLensControl) Then
                    Index = 1
                    If (DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.twoCamerasGroup) Then
                        Index = 3
                    End If
                End If

                ' Each iteration grabs a new image set from the camera driver, so the values
                ' reflect frame-to-frame variation.
                For i = 1 To ExposureCount
                    Dim myImageSet = DriverMgr.singleton.drv_camera().grab()
                    Dim myGrabbedImage As Intensity16 = myImageSet(Index)
                    focusIndexValues.Add(Me.mDicFocusIndicator.FocusIndicatorValue(myGrabbedImage))
                Next

                ' A single exposure gives a range of 0. For several, values 100, 110 and 120 give
                ' range 20 and focus value 110. An ExposureCount below 1 leaves the list empty,
                ' and indexing it or calling Max on it throws.
                If ExposureCount = 1 Then
                    CType(sender, VelmeRel.LensController.LensControl).FocusValueRange = 0
                    CType(sender, VelmeRel.LensController.LensControl).FocusValue = focusIndexValues(0)
                Else
                    CType(sender, VelmeRel.LensController.LensControl).FocusValueRange = focusIndexValues.Max() - focusIndexValues.Min()
                    CType(sender, VelmeRel.LensController.LensControl).FocusValue = CInt(focusIndexValues.Average())
                End If
            Case Else
                ' On non-DIC equipment, the focus is measured inside one ROI that the user
                ' selected in the recipe tool's annotations. Zero or several selections throw, and
                ' the message is shown to the caller.
                Dim selectedROIs = Me.mRecipeTool.AnnotationRegions.Cast(Of Atalasoft.Annotate.UI.AnnotationUI)().Where(Function(x) x.Selected).ToList()
                If selectedROIs.Count <> 1 Then
                    Throw New System.Exception("Select a single ROI to be used for focus calulations.")
                End If
                ' UpdateRecipe runs before the lookup so the recipe's OnDemand children match the
                ' annotations. The ROI is then found by matching its object to the selected
                ' annotation's Tag.
                Me.mRecipeTool.UpdateRecipe()
                Dim sROI As ROI = CType(Me.mRecipeTool.Recipe.OnDemand.Children.Where(Function(x) x Is selectedROIs(0).Tag).FirstOrDefault(), ROI)
                If sROI IsNot Nothing Then
                    Dim rect As Intensity16
                    For i = 1 To ExposureCount
                        ' The ROI's normalized rectangle is turned into pixels at the camera's
                        ' current resolution and cropped from the first image of each grab.
                        rect = New Intensity16(DriverMgr.singleton.drv_camera().grab()(0), CType(sROI.NormalizedRectangle, NormalizedRectangle).AbsoluteRectangle(DriverMgr.singleton.drv_camera.resolution))
                        focusIndexValues.Add(Globals.Singleton.PartTrackingForm.PartTracker.FocusIndicatorValue(rect))
                    Next

                    ' Same mean and spread rule as the DIC branch. If no recipe child matches the
                    ' Tag, the lens control is not updated.
                    If ExposureCount = 1 Then
                        CType(sender, VelmeRel.LensController.LensControl).FocusValueRange = 0
                        CType(sender, VelmeRel.LensController.LensControl).FocusValue = focusIndexValues(0)
                    Else
                        CType(sender, VelmeRel.LensController.LensControl).FocusValueRange = focusIndexValues.Max() - focusIndexValues.Min()
                        CType(sender, VelmeRel.LensController.LensControl).FocusValue = CInt(focusIndexValues.Average())
                    End If
                End If
        End Select
    End Sub

#Region "Simulated Camera"
    ''' <summary>
    ''' Points the camera driver's data file at the given file. Unless OnlyLoadImage is set, it then
    ''' copies ROI, grating fringe value and related settings from the driver into the application,
    ''' as enabled in UserConfiguration.
    ''' </summary>
    Public Sub LoadSimulatedCameraImage(ByVal Filename As String, Optional ByVal OnlyLoadImage As Boolean = False)
        ' A missing file raises FileNotFoundException before the driver is touched.
        If Not File.Exists(Filename) Then
            Throw New FileNotFoundException(String.Empty, Filename)
        End If

        DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.Datafile).set(Filename)
        Application.DoEvents()      ' Need to allow the camera image to load before changing anything else.

        If OnlyLoadImage = False Then
            If UserConfiguration.Singleton.OnCameraFileLoadSetROI Then
                ' The driver's ROI property is read as comma-separated x, y, width and height.
                ' "10,20,300,200" becomes Rectangle(10, 20, 300, 200). Fewer than four parts, or
                ' text that is not a number, throws.
                Dim roiValue = DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.ROI).val

                Dim rois = roiValue.Split(CType(",", Char))
                Dim rect As New Rectangle(CType(rois(0), Integer), CType(rois(1), Integer), CType(rois(2), Integer), CType(rois(3), Integer))
                Dim regions As New NormalizedRectangleWithShapeList(True, NormalizedRectangleWithShapeList.ContentTypeEnum.ROI)
                regions.Add(New NormalizedRectangleWithShape("0001", Shape.rectangle, New NormalizedRectangle(rect, myCameraResolution)))
                ' The same region list is given to both the recipe tool and the camera driver so
                ' they agree, and the viewer is then redrawn to show it.
                mRecipeTool.Regions = regions
                DriverMgr.singleton.drv_camera.RegionOfInterest = regions
                Globals.Singleton.AnnotateViewer1.Refresh()
            End If

            If UserConfiguration.Singleton.OnCameraFileLoadSetGratingFringeValue Then
                ' The fringe value from the driver is taken as mils and written to the active
                ' grating. regen_id runs after the value changes, then the grating goes to
                ' ConfigMgr.
                Dim frv As Single = CSng(DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.FringeValue).val)

                Dim activeGrating = GratingCollection.Singleton(UserConfiguration.Singleton.Grating)
                activeGrating.FringeValue = New Single_w_length(frv, units.length.mil)
                activeGrating.regen_id()
                ConfigMgr.singleton().Grating = activeGrating
                ' The collection slot that has the active grating's serial number is replaced with
                ' a new Grating built from the edited one. The collection is then saved, and the
                ' camera form reselects that serial number.
                GratingCollection.Singleton(GratingCollection.Singleton.IndexWithSerialNumber(activeGrating.SerialNumber)) = New Grating(activeGrating)

                GratingCollection.Singleton.Save()
                myCameraForm.SetCurrentGrating(activeGrating.SerialNumber)
            End If

            If UserConfiguration.Singleton.OnCameraFileLoadSetPhaseAmplitude Then
                Dim phaseAmplitude As Single = CSng(DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.PhaseAmplitudeThreshold).val)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the simulation settings window on first use only, so its event handler is attached
    ''' once and its fixed start position is set once. Later clicks reuse it with the same
    ''' show/hide/activate toggle.
    ''' </summary>
    Private Sub tsmiSimulatedCameraSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        If mySimulationSettings Is Nothing Then
            mySimulationSettings = New frmSimulationSettings(True)
            AddHandler mySimulationSettings.LoadSimulatedCameraImage, AddressOf mySimulationSettings_LoadSimulatedCameraImage
            mySimulationSettings.Location = New Point(0, 247)
        End If

        mySimulationSettings.MdiParent = Me

        If Not mySimulationSettings.Visible Then
            mySimulationSettings.Show()
        ElseIf Me.ActiveMdiChild Is mySimulationSettings Then
            mySimulationSettings.Hide()
        Else
            mySimulationSettings.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Any exception from loading, such as a missing file or an ROI string that cannot be parsed,
    ''' is reported to the user with one generic message.
    ''' </summary>
    Private Sub mySimulationSettings_LoadSimulatedCameraImage(ByVal sender As Object, ByVal Filename As String)
        Try
            LoadSimulatedCameraImage(Filename)
        Catch ex As Exception
            MessageBox.Show("The selected file is invalid.")
        End Try
    End Sub
#End Region

    Private Sub tsmiPartTracking_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Globals.Singleton.PartTrackingForm.Visible Then
            Globals.Singleton.PartTrackingForm.Show()
        ElseIf Me.ActiveMdiChild Is Globals.Singleton.PartTrackingForm Then
            Globals.Singleton.PartTrackingForm.Hide()
        Else
            Globals.Singleton.PartTrackingForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Only the DFP camera form supports opening the accuracy check. With any other form, the click
    ''' does nothing.
    ''' </summary>
    Private Sub OpenAccuracyCheckContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If myDFPCameraForm IsNot Nothing Then
            myDFPCameraForm.OpenAccuracyCheck()
        End If
    End Sub

    Private Sub tsmiHome_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The homing dialog is shown only when InitiateHome returns True. The status text is
        ' shorter when both the fringe and part motion systems exist.
        If (InitiateHome(Me)) Then
            If myFringeMotionSystem IsNot Nothing And myPartMotionSystem IsNot Nothing Then
                HomeDialog.StatusText = "(Press ESC to abort)"
            Else
                HomeDialog.StatusText = "Seeking home limit... (Press ESC to abort)"
            End If
            HomeDialog.ShowDialog(Me)
        End If
    End Sub

    ''' <summary>
    ''' On single-axis stage equipment, keeps the stage position as the initial position when the
    ''' height control loses focus. Other equipment is ignored.
    ''' </summary>
    Private Sub myHeightControl_Deactivate(ByVal sender As Object, ByVal e As EventArgs)
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.SingleAxisMotionStageMisumi, AnalysisEngine.Equipment_t.TriMeasureCurvatureStage, AnalysisEngine.Equipment_t.TriMeasureMultiCurvatureStage
                ' Save the initial position
                UserConfiguration.Singleton.InitialPosition = New Single_w_length(CType(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition.ToString("F2"), Single), units.length.millimeter)
                UserConfiguration.Singleton.Save()
        End Select
    End Sub

    Private Sub mfrmMetadata_Deactivate(ByVal sender As Object, ByVal e As EventArgs)
        UserConfiguration.Singleton.Metadata = mfrmMetadata.MetadataSettings.Metadata
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the window is hidden, so the same instance and its entered metadata
    ''' survive to be shown again.
    ''' </summary>
    Private Sub mfrmMetadata_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        e.Cancel = True
        mfrmMetadata.Hide()
    End Sub

    Private Sub mMdiClient_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Apparently Deactivate does not fire in MDI child forms when another MDI child form is clicked.
        ' So do a ugly hack to work around it.  Moving on...
        If mfrmMetadata IsNot Nothing Then
            UserConfiguration.Singleton.Metadata = mfrmMetadata.MetadataSettings.Metadata
        End If
    End Sub

    Private Sub MenuStrip1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuStrip1.Click
        ' Apparently Deactivate does not fire in MDI child forms when another MDI child form is clicked.
        ' So do a ugly hack to work around it.  Moving on...
        If mfrmMetadata IsNot Nothing Then
            UserConfiguration.Singleton.Metadata = mfrmMetadata.MetadataSettings.Metadata
        End If
    End Sub

    ''' <summary>
    ''' Returns the message for the first missing metadata field, or String.Empty when everything
    ''' needed is present. Callers can treat any non-empty result as a reason to block the
    ''' measurement.
    ''' </summary>
    Public Shared Function MetadataCheck() As String
        ' A field fails only when its Required flag is set and its value is null, empty or
        ' whitespace.
        If UserConfiguration.Singleton.Metadata.LotIdRequired And String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.LotId) Then
            Return "'Lot Id' metadata required."
        End If
        If UserConfiguration.Singleton.Metadata.OperatorIdRequired And String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.OperatorId) Then
            Return "'Operator Id' metadata required."
        End If
        If UserConfiguration.Singleton.Metadata.ProductIdRequired And String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.ProductId) Then
            Return "'Product Id' metadata required."
        End If
        If UserConfiguration.Singleton.Metadata.SerialNumberIdRequired And String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.SerialNumberId) Then
            Return "'Serial Number Id' metadata required."
        End If
        If UserConfiguration.Singleton.Metadata.TestIdRequired And String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.TestId) Then
            Return "'Test Id' metadata required."
        End If

        ' With on-demand autosave on, the most recent path and filename templates are used, or the
        ' defaults when no recent ones exist. Any metadata placeholder in either template then
        ' becomes required.
        If UserConfiguration.Singleton.OnDemandAutosaveEnabled Then
            Dim outputPathTemplate As String
            If UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Count > 0 Then
                outputPathTemplate = UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Item(0)
            Else
                outputPathTemplate = AutosaveSettings.DefaultOutputPathTemplate
            End If

            Dim filenameTemplate As String
            If UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Count > 0 Then
                filenameTemplate = UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Item(0)
            Else
                filenameTemplate = AutosaveSettings.DefaultFilenameTemplate
            End If

            ' Templates are lowercased before matching, so "<LotId>" and "<lotid>" both count as
            ' using the lot id.
            If (outputPathTemplate.ToLower.Contains("<lotid>") Or filenameTemplate.ToLower.Contains("<lotid>")) And
               String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.LotId) Then
                Return "Current Autosave configuration requires 'Lot Id' metadata."
            End If
            If (outputPathTemplate.ToLower.Contains("<operatorid>") Or filenameTemplate.ToLower.Contains("<operatorid>")) And
                String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.OperatorId) Then
                Return "Current Autosave configuration requires 'Operator Id' metadata."
            End If
            If (outputPathTemplate.ToLower.Contains("<productid>") Or filenameTemplate.ToLower.Contains("<productid>")) And
                String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.ProductId) Then
                Return "Current Autosave configuration requires 'Product Id' metadata."
            End If
            If (outputPathTemplate.ToLower.Contains("<serialnumberid>") Or filenameTemplate.ToLower.Contains("<serialnumberid>")) And
                String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.SerialNumberId) Then
                Return "Current Autosave configuration requires 'Serial Number Id' metadata."
            End If
            If (outputPathTemplate.ToLower.Contains("<testid>") Or filenameTemplate.ToLower.Contains("<testid>")) And
                String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.TestId) Then
                Return "Current Autosave configuration requires 'Test Id' metadata."
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Shrinks a floating rectangle to the whole pixels inside it by rounding the origin up and the
    ''' far edges down. X=1.2, Y=2.5, W=10, H=5 gives x=2, y=3, w=floor(11.2-2)=9, h=floor(7.5-3)=4.
    ''' </summary>
    Public Shared Function AbsoluteRectangle(ByVal rect As RectangleF) As Rectangle
        Dim x As Integer = CInt(Math.Ceiling(rect.X))
        Dim y As Integer = CInt(Math.Ceiling(rect.Y))
        Dim w As Integer = CInt(Math.Floor(rect.Right - x))
        Dim h As Integer = CInt(Math.Floor(rect.Bottom - y))
        Return New Rectangle(x, y, w, h)
    End Function

    ''' <summary>
    ''' Looks for the analysis executable first next to this application, then in the Program Files
    ''' install folder. If it is in neither place, it throws.
    ''' </summary>
    Public Shared Function SurfaceAnalysisExeLocation() As String
        Dim exePath As String

        ' Check the folder where this version of the application is located
        exePath = Path.GetDirectoryName(Application.ExecutablePath) & "\SurfaceAnalysis.exe"
        If File.Exists(exePath) Then
            Return exePath
        End If

        'Check the Program Files installation folder
        exePath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Northwind\Surface Analysis\SurfaceAnalysis.exe"
        If File.Exists(exePath) Then
            Return exePath
        End If

        Throw New Exception("Surface Analysis application is not installed.")
    End Function

#Region "Application Idle"
    ''' <summary>
    ''' The idle timer can raise this from another thread. Invoke runs the handler on the form's UI
    ''' thread and waits for it to finish.
    ''' </summary>
    Private Sub ApplicationIdle_TickAsync(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.Visible Then Exit Sub ' Prevent calls to other threads to invoke methods on an aborted form.
        Me.Invoke(New ApplicationIdle.TimeRemainingEventHandler(AddressOf ApplicationIdle_TickAsync_Handler), New Object() {sender, e})
    End Sub

    Private Sub ApplicationIdle_TickAsync_Handler(ByVal sender As Object, ByVal e As EventArgs)
        Console.WriteLine(Globals.Singleton.ApplicationIdle.TimeRemainingName)
        Console.WriteLine(Globals.Singleton.ApplicationIdle.TimeRemaining)
        Console.WriteLine(Globals.Singleton.ApplicationIdle.TimeElapsed)
    End Sub

    Private Sub ApplicationIdle_ActivityAsync(ByVal sender As Object, ByVal e As VelmeRel.Utility.ApplicationIdle.ActivityEventArgs)
        If Not Me.Visible Then Exit Sub ' Prevent calls to other threads to invoke methods on an aborted form.
        Me.Invoke(New ApplicationIdle.ActivityEventHandler(AddressOf ApplicationIdle_ActivityAsync_Handler), New Object() {sender, e})
    End Sub

    Private Sub ApplicationIdle_ActivityAsync_Handler(ByVal sender As Object, ByVal e As VelmeRel.Utility.ApplicationIdle.ActivityEventArgs)
        Console.WriteLine(e.Message.ToString())
    End Sub

    ''' <summary>
    ''' Same marshalling as the tick event. Only the idle timer named "Projector Standby" has an
    ''' effect, and it passes its time to SetProjectorToStandby. Other names are ignored.
    ''' </summary>
    Private Sub ApplicationIdle_IdleAsync(ByVal sender As Object, ByVal e As VelmeRel.Utility.ApplicationIdle.IdleTimeEventArgs)
        If Not Me.Visible Then Exit Sub ' Prevent calls to other threads to invoke methods on an aborted form.
        Me.Invoke(New ApplicationIdle.IdleEventHandler(AddressOf ApplicationIdle_IdleAsync_Handler), New Object() {sender, e})
    End Sub

    Private Sub ApplicationIdle_IdleAsync_Handler(ByVal sender As Object, ByVal e As VelmeRel.Utility.ApplicationIdle.IdleTimeEventArgs)
        Select Case e.Name
            Case "Projector Standby"
                SetProjectorToStandby(e.Time)
        End Select
    End Sub
#End Region

#Region "ISM"
    ''' <summary>
    ''' When not remote controlled, FourSpectra and VacuumOff give index 0. VacuumOffThenVacuumOn
    ''' gives 1 only while the PLC is initialized and the vacuum valve is on. Every other case ends
    ''' without a Return, so the function gives the Integer default, 0.
    ''' </summary>
    Public Shared Function IsmAcquisitionIndex() As Integer
        If Not Globals.Singleton.IsmRemoteControlled Then
            Select Case Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration
                Case frmIsmSettings.IsmSettings.MeasurementConfigurationValue.FourSpectra, frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOff
                    Return 0
                Case frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOffThenVacuumOn
                    If Globals.Singleton.Ism_Plc.Initialized AndAlso Globals.Singleton.Ism_Plc.VacuumValve Then
                        Return 1
                    Else
                        Return 0
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' The button is hidden and its glow turned off before the wafer-failed dialog opens. The
    ''' dialog receives the inverse of ExternalInspectionFailed.
    ''' </summary>
    Private Sub btnContinue_Click(ByVal sender As Object, ByVal e As EventArgs)
        btnContinue.Visible = False
        btnContinue.GlowEnabled = False
        LaunchWaferFailedDialog(Not ExternalInspectionFailed)
    End Sub

    ''' <summary>
    ''' After a PLC reset, starts the same homing sequence and status text as the Home menu item.
    ''' </summary>
    Private Sub mfrmIsmMachineStatus_PlcReset(ByVal sender As Object)
        If (InitiateHome(Me)) Then
            If myFringeMotionSystem IsNot Nothing And myPartMotionSystem IsNot Nothing Then
                HomeDialog.StatusText = "(Press ESC to abort)"
            Else
                HomeDialog.StatusText = "Seeking home limit... (Press ESC to abort)"
            End If
            HomeDialog.ShowDialog(Me)
        End If
    End Sub
#End Region

#End Region

End Class
