' Creates the camera child windows inside the main window, connects their events to handlers here,
' and manages what happens around each measurement. NewCameraWindow and NewDFPCameraWindow hand
' the shared mRecipeTool to the new form and load a recipe into it (ISM default, user default file
' or the built-in DefaultRecipe). They then copy its regions to the camera driver's region of
' interest. Acquisition start disables the main menu and, in folder simulation, loads the next
' image; completion restores it. The ISM result path sends pass/fail and unload messages over
' mNetworkTerminal, asking the operator through a dialog when a wafer fails outside auto mode.
' SetProjectorToStandby pauses the camera and projector until the user resumes or quits.
Imports VelmeRel.Engine
Imports SurfaceMeasurement.Globals
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.AtalasoftSupport.VB6XfrmSupport
Imports VelmeRel.Recipe
Imports VelmeRel.Recipe.DataSink
Imports VelmeRel.Recipe.ResultValue
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports Atalasoft.Imaging.Dicom.UserInterfaces
Imports VelmeRel.AtalasoftSupport
Imports BetterFolderBrowser
Imports System.IO
Imports VelmeRel.Algorithms
Imports VelmeRel.LensController
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls
Imports Velmerel.StudioControls
Imports VelmeRel.Algorithms.Filters
Imports VelmeRel.MotionSystems.Mimelia
Imports VelmeRel.Timing
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel.MotionSystems.Misumi

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Camera Window Methods"

    ''' <summary>
    ''' Contruct a new camera window with it's frmCameraControl
    ''' </summary>
    Private Sub NewCameraWindow()
        ' The window is centred in the client area minus the menu and status strips. For example,
        ' a 1200x800 client with a 24 px menu, a 22 px status strip and a 640x480 form gives X =
        ' (1200-640)/2 = 280 and Y = (800-24-22-480)/2 = 137.
        myCameraForm = New frmCamera
        myCameraForm.MdiParent = Me
        myCameraForm.Location = New System.Drawing.Point(((Me.ClientSize.Width - myCameraForm.Width) / 2), ((Me.ClientSize.Height - Me.MenuStrip1.Height - Me.StatusStrip1.Height - myCameraForm.Height) / 2))
        ' These handlers route the camera form's requests into the main form, which owns the menu,
        ' cursor, metadata and camera control windows.
        AddHandler myCameraForm.BeginAcquisition, AddressOf myCameraForm_BeginAcquisition
        AddHandler myCameraForm.MeasurementCompleted, AddressOf myCameraForm_MeasurementCompleted
        AddHandler myCameraForm.LaunchThermalProfiler, AddressOf myCameraForm_LaunchThermalProfiler
        AddHandler myCameraForm.CenterMe, AddressOf myCameraForm_CenterMe
        AddHandler myCameraForm.ShowCameraControlWindow, AddressOf CameraForm_ShowCameraControlWindow
        AddHandler myCameraForm.ShowMetadataSettingsWindow, AddressOf CameraForm_ShowMetadataSettingsWindow
        AddHandler myCameraForm.UpdateMetadataSettingsWindow, AddressOf CameraForm_UpdateMetadataSettingsWindow

        ' The form is given mRecipeTool before any recipe is loaded, so the recipe loaded below is
        ' the one the form works with.
        myCameraForm.RecipeTool = mRecipeTool

        InitializeCameraControlWindow()

        ' Or evaluates both operands, so the ISM recipe is used either on ISM equipment or when
        ' ISM is simulated. In this mode the recipe comes from the current wafer type, measurement
        ' configuration and lateral resolution, not from a file.
        If AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.ThinFilmStressWithIsm Or Singleton.SimulateISM Then
            AddHandler myCameraForm.IsmMeasurementsCompleted, AddressOf myCameraForm_IsmMeasurementsCompleted
            mRecipeTool.IndependentRecipeMode = True
            mRecipeTool.LoadRecipe(DefaultIsmRecipe(Singleton.CurrentIsmSettings.WaferType, Singleton.CurrentIsmSettings.MeasurementConfiguration, UserConfiguration.Singleton().LateralResolution.Value))
        Else
            ' The tracked parts group is included only when the scanning camera has not been
            ' initialized.
            mRecipeTool.IncludeTrackedPartsGroup = Not Singleton.ScanningCamera.Initialized
            ' A configured default file wins over the built-in recipe. If the file is missing or
            ' fails to load, the user is told and the setting is cleared, so the next window falls
            ' back to DefaultRecipe. No recipe is loaded in this call in those two cases.
            If Not String.IsNullOrWhiteSpace(UserConfiguration.Singleton().DefaultRecipeFile) Then
                If Not File.Exists(UserConfiguration.Singleton().DefaultRecipeFile) Then
                    MessageBox.Show("The previously assigned Default Recipe File" + vbCr + vbCr + UserConfiguration.Singleton().DefaultRecipeFile + vbCr + vbCr + "no longer exists.", "Surface Measurement Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    UserConfiguration.Singleton().DefaultRecipeFile = String.Empty
                Else
                    Try
                        mRecipeTool.LoadRecipe(New akx_recipe(UserConfiguration.Singleton().DefaultRecipeFile))
                    Catch e As Exception
                        MessageBox.Show("There was an error loading the previously assigned Default Recipe File" + vbCr + vbCr + UserConfiguration.Singleton().DefaultRecipeFile + vbCr + vbCr, "Surface Measurement Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        UserConfiguration.Singleton().DefaultRecipeFile = String.Empty
                    End Try
                End If
            Else
                mRecipeTool.LoadRecipe(DefaultRecipe)
            End If
        End If

        ' This must come after the recipe load so the driver's region of interest matches the
        ' regions of whichever recipe was loaded.
        DriverMgr.singleton().drv_camera().RegionOfInterest = mRecipeTool.Regions

        ' Result handlers are attached last, once the form and recipe tool are set up.
        AddHandler myCameraForm.RecipeAnalyzed, AddressOf myCameraForm_RecipeAnalyzed
        AddHandler myCameraForm.ExportGaugeResultSummary, AddressOf myCameraForm_ExportGaugeResultSummary
        AddHandler myCameraForm.ResetGaugeSummary, AddressOf myCameraForm_ResetGaugeResultSummary
    End Sub

    ''' <summary>
    ''' Builds the fallback recipe with an on-demand analysis only. The same Coplanarity gauge
    ''' template is attached twice: once to a "Tracked Parts" group and once to a single ROI named
    ''' "0001", each with an LSFRotate displacement filter. Both the data unit and the length gauge
    ''' unit come from the configured surface units.
    ''' </summary>
    Shared Function DefaultRecipe() As akx_recipe
        Dim defaultRcp As akx_recipe = New akx_recipe()
        Dim analysis As AnalysisRecipe = New AnalysisRecipe
        analysis.DataUnit = New units.length(UserConfiguration.Singleton().SurfaceUnits.ToString)

        Dim gauge As AnalysisGaugeDefinition = New AnalysisGaugeDefinition("Coplanarity")

        Dim trackedPartsGroup As Group = New Group("Tracked Parts")
        trackedPartsGroup.LocalDisplacementFilters.Add(New LSFRotate)
        ' Each owner gets its own gauge definition built from the shared template, rather than the
        ' template object itself.
        trackedPartsGroup.LocalGauges.Add(New AnalysisGaugeDefinition(gauge, True))
        CType(analysis, AnalysisRecipe.IAnalysisRecipe).Children.Add(trackedPartsGroup)

        ' The ROI is given as a normalized rectangle built from 0.25 and 0.5 values, not in
        ' pixels.
        Dim ROI1 As ROI = New ROI("0001", New NormalizedRectangle(0.25, 0.25, 0.5, 0.5))
        ROI1.LocalDisplacementFilters.Add(New LSFRotate)
        ROI1.LocalGauges.Add(New AnalysisGaugeDefinition(gauge, True))
        CType(analysis, AnalysisRecipe.IAnalysisRecipe).Children.Add(ROI1)

        analysis.SetLengthGaugeUnit(units.length.create(UserConfiguration.Singleton.SurfaceUnits.ToString))
        ' Precision is one more than the surface unit's enum value. For example, a unit whose
        ' value is 2 gives 3 digits.
        analysis.SetLengthGaugePrecision(CInt(UserConfiguration.Singleton.SurfaceUnits) + 1)

        defaultRcp.OnDemand = analysis
        Return defaultRcp
    End Function

    ''' <summary>
    ''' Only the main and DFP camera forms can be sized here; any other form throws. DIC forms are
    ''' only re-centred, in myCameraForm_CenterMe.
    ''' </summary>
    Private Sub ResetCameraWindow(ByVal CameraForm As Form)
        If Not (CameraForm Is myCameraForm Or CameraForm Is myDFPCameraForm) Then
            Throw New Exception("Unsuppored Camera Form")
        End If
        ' Horizontal space reserved for the camera control window, equal to its width plus 120 px.
        ' The camera window is first given the rest of the client area.
        Dim CameraControlHeight As Integer = Singleton.CameraControlWindow.Width + 120

        Dim NewWindowSize As Size = New Size(Me.ClientSize.Width - SystemInformation.Border3DSize.Width * 2 - CameraControlHeight,
                                             Me.ClientSize.Height - SystemInformation.Border3DSize.Height * 2 - Me.MenuStrip1.Height - Me.StatusStrip1.Height)
        Dim myCameraVerticalFormSpace As StatusStrip
        Dim myDisplay As Atalasoft.Annotate.UI.AnnotateViewer
        Dim myZoomTool As VelmeRel.AtalasoftSupport.ZoomTool

        If CameraForm Is myCameraForm Then
            myCameraVerticalFormSpace = myCameraForm.StatusStrip1
            myDisplay = myCameraForm.annvwrImageDisplay
            myZoomTool = CType(CameraForm, frmCamera).ZoomTool
        Else
            myCameraVerticalFormSpace = myDFPCameraForm.StatusStrip1
            myDisplay = myDFPCameraForm.annvwrImageDisplay
            myZoomTool = CType(CameraForm, frmDFPCamera).ZoomTool
        End If

        ' Setting the maximum size first makes ClientSize below the largest image area available,
        ' before the window shrinks to fit the image.
        CameraForm.Size = NewWindowSize

        'Set up view of camera image with maximum share of window
        Dim ImageAreaSize As Size = New Size(CameraForm.ClientSize.Width, CameraForm.ClientSize.Height - myCameraVerticalFormSpace.Height)
        ' The zoom that fits the whole image in the available area is the smaller of the two axis
        ' ratios. For example, a 1176x700 area and a 2048x1536 camera give min(0.574, 0.456) =
        ' 0.456.
        Dim PreferredZoom As Double = Math.Min(CDbl(ImageAreaSize.Width) / CDbl(myCameraResolution.Width), CDbl(ImageAreaSize.Height) / CDbl(myCameraResolution.Height))
        ' Images that already fit are never enlarged. Only a zoom below 1 is applied, and the
        ' window is then shrunk to the zoomed image plus the status strip. Scroll bars are turned
        ' off during that resize and set back to automatic afterwards.
        If PreferredZoom < 1.0 Then
            myZoomTool.Viewer.Zoom = PreferredZoom
            myDisplay.ScrollBarStyle = ScrollBarVisibility.Never
            CameraForm.ClientSize = New Size(PreferredZoom * myCameraResolution.Width, PreferredZoom * myCameraResolution.Height + myCameraVerticalFormSpace.Height)
            myDisplay.ScrollBarStyle = ScrollBarVisibility.Automatic
        Else
            ' At zoom 1 or more, the window shrinks to the image at native size, and the viewer
            ' zoom is left unchanged.
            CameraForm.ClientSize = New Size(myCameraResolution.Width, myCameraResolution.Height + myCameraVerticalFormSpace.Height)
        End If

        ' resize camera window
        ' center camera form
        Dim offsetX As Integer = CameraControlHeight / 2 + NewWindowSize.Width / 2 - CameraForm.Size.Width / 2
        ' offsetX places the form's centre at half of (reserved width + available width), which is
        ' the centre of the whole client width less borders. For example, client 1600, border 2
        ' and control width 300 give reserve 420 and available 1176. A 1000 px form then gets
        ' offsetX = 210 + 588 - 500 = 298, so its centre sits at 798.
        Dim offsetY As Integer = NewWindowSize.Height / 2 - CameraForm.Size.Height / 2
        CameraForm.Location = New Drawing.Point(Me.ClientRectangle.Location.X + offsetX, Me.ClientRectangle.Location.Y + offsetY)
    End Sub

    ''' <summary>
    ''' Main and DFP forms are resized and centred. A DIC form is only moved to the centre at its
    ''' current size. Any other sender is ignored.
    ''' </summary>
    Private Sub myCameraForm_CenterMe(ByVal sender As Object)
        If sender Is myCameraForm Then
            ResetCameraWindow(myCameraForm)
        ElseIf sender Is myDFPCameraForm Then
            ResetCameraWindow(myDFPCameraForm)
        ElseIf sender Is myDICCameraForm Then
            myDICCameraForm.Location = New System.Drawing.Point(((Me.ClientSize.Width - myDICCameraForm.Width) / 2), ((Me.ClientSize.Height - Me.MenuStrip1.Height - Me.StatusStrip1.Height - myDICCameraForm.Height) / 2))
        End If
    End Sub

    Private Sub myCameraForm_BeginAcquisition(ByVal sender As Object, ByVal AcqType As Integer)
        Me.Cursor = Cursors.WaitCursor
        ' A new tracked-parts run in gauge-results-only mode (acquisition type 0) clears the
        ' summary window and the on-demand acquisition index first. AndAlso makes sure
        ' PartTrackingForm is not Nothing before it is used.
        If AcqType = 0 AndAlso Singleton.PartTrackingForm IsNot Nothing AndAlso Singleton.PartTrackingForm.PartTrackingEnabled AndAlso mRecipeTool.Mode = VelmeRel.AtalasoftSupport.RecipeTool.ModeValue.GaugeResultsOnly Then
            Me.myGaugeResultSummaryWindow.Reset()
            RecipeProcessor.singleton.ResetOnDemandAcqIndex()
        End If

        ' The menu stays disabled until myCameraForm_MeasurementCompleted turns it back on.
        EnableMainMenu(False)

        ' Single-file mode loads no new simulated file. Folder mode takes the next file from the
        ' source folder and only warns when none can be loaded.
        If (mySimulationSettings IsNot Nothing) AndAlso (mySimulationSettings.Mode <> frmSimulationSettings.ModeValue.SingleFile) Then
            ' A blank name means no next file could be found. Like the load failures below, this
            ' only warns the user; the acquisition itself is not stopped here.
            Dim ImageFile As String = mySimulationSettings.NextSourceFile
            If String.IsNullOrWhiteSpace(ImageFile) Then
                MessageBox.Show("A new source file could not be loaded from the current 'Camera Source Folder'.", "Acquisition Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Try
                    LoadSimulatedCameraImage(ImageFile, False)
                Catch ex As IO.FileNotFoundException
                    ' A missing file gets its own message naming the file. Every other exception
                    ' shows the generic warning.
                    MessageBox.Show("A new source file could not be loaded from the current 'Camera Source Folder'." + vbLf + "(File '" + ex.FileName + "' does not exist.", "Acquisition Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Catch ex As Exception
                    MessageBox.Show("A new source file could not be loaded from the current 'Camera Source Folder'.", "Acquisition Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            End If
        End If
    End Sub

    Private Sub myCameraForm_MeasurementCompleted(ByVal sender As Object)
        Me.Cursor = Cursors.Default
        ' Under ISM remote control the menu stays disabled after a measurement; the ISM result
        ' path re-enables only the Window and Help menus.
        If Not Singleton.IsmRemoteControlled Then
            EnableMainMenu(True)
        End If
    End Sub

    ''' <summary>
    ''' Decides pass or fail for an ISM wafer and runs the matching handshake. An external
    ''' inspection failure is checked first and does not set InternalInspectionFailed. Next comes
    ''' InternalInspectionFails, and then each stored recipe result. In auto mode the result is sent
    ''' and the wafer unloaded straight away. Otherwise only a pass is handled automatically, and a
    ''' fail goes to the operator.
    ''' </summary>
    Private Sub myCameraForm_IsmMeasurementsCompleted(ByVal sender As Object)
        If Not mfrmWaferIndicator Is Nothing Then
            mfrmWaferIndicator.Enabled = True
        End If
        InternalInspectionFailed = False

        Dim AnyGaugeFailedResults As Boolean
        If ExternalInspectionFailed Then
            AnyGaugeFailedResults = True
        ElseIf InternalInspectionFails Then
            InternalInspectionFailed = True
            AnyGaugeFailedResults = True
        Else
            ' The scan stops at the first FAIL summary. An empty result list counts as a pass.
            For Each A As AnalysisRecipe In Globals.Singleton.IsmRecipeResults
                If (CType(A, AnalysisRecipeBase)).GaugeResultSummary = GaugeResultSummaryValue.FAIL Then
                    InternalInspectionFailed = True
                    AnyGaugeFailedResults = True
                    Exit For
                End If
            Next
        End If
        If Globals.Singleton.CurrentIsmSettings.AutoMode Then
            Dim NetworkResultsMessage As String

            If AnyGaugeFailedResults Then
                NetworkResultsMessage = "MEAS_RES_FAIL"
                lblInspectionStatus.Text = "FAIL"
            Else
                NetworkResultsMessage = "MEAS_RES_PASS"
                lblInspectionStatus.Text = "PASS"
            End If
            ' The order is result message first, then the load/unload position with pins extended,
            ' and only then the UNLOAD request.
            mNetworkTerminal.SendData(NetworkResultsMessage)
            ConfigureIsmForLoadUnload(True)
            mNetworkTerminal.SendData("UNLOAD")
            If mIsmPlc IsNot Nothing Then mIsmPlc.InternalLight = False
            Me.WindowToolStripMenuItem.Enabled = True
            Me.HelpToolStripMenuItem.Enabled = True
        Else
            If Not AnyGaugeFailedResults Then
                lblInspectionStatus.Text = "PASS"
                mNetworkTerminal.SendData("MEAS_RES_PASS")
                ConfigureIsmForLoadUnload(True)
                mNetworkTerminal.SendData("UNLOAD")
                If mIsmPlc IsNot Nothing Then mIsmPlc.InternalLight = False
                Me.WindowToolStripMenuItem.Enabled = True
                Me.HelpToolStripMenuItem.Enabled = True
            Else
                lblInspectionStatus.Text = "FAIL"
                ' The peer is told that user input is needed before the blocking dialog opens.
                ' Retest is offered only when the failure is not external.
                mNetworkTerminal.SendData("USER_INPUT_REQ")
                LaunchWaferFailedDialog(Not ExternalInspectionFailed)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps the operator's choice to network messages. Continue choices send the result and UNLOAD.
    ''' Remove choices send the result, wait for the operator's OK and then send WAFER_REMOVED
    ''' instead of UNLOAD. Pass choices send MEAS_RES_PASS_UR, not MEAS_RES_PASS.
    ''' </summary>
    Private Sub LaunchWaferFailedDialog(ByVal IncludeRetestOption As Boolean)
        Using WFD As IsmDialogs.WaferFailedDialog = New IsmDialogs.WaferFailedDialog(IncludeRetestOption)
        Select Case WFD.ShowDialog()
            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.ContinueFail
                mNetworkTerminal.SendData("MEAS_RES_FAIL")
                ConfigureIsmForLoadUnload(True)
                mNetworkTerminal.SendData("UNLOAD")

            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.ContinuePass
                mNetworkTerminal.SendData("MEAS_RES_PASS_UR")
                ConfigureIsmForLoadUnload(True)
                mNetworkTerminal.SendData("UNLOAD")
            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.RemovePass
                mNetworkTerminal.SendData("MEAS_RES_PASS_UR")
                ConfigureIsmForLoadUnload(True)
                MessageBox.Show("Press OK after removing the wafer from the ISM.", "Wafer Removal Confirmation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                mNetworkTerminal.SendData("WAFER_REMOVED")
            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.RemoveFail
                mNetworkTerminal.SendData("MEAS_RES_FAIL")
                ConfigureIsmForLoadUnload(True)
                MessageBox.Show("Press OK after removing the wafer from the ISM.", "Wafer Removal Confirmation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                mNetworkTerminal.SendData("WAFER_REMOVED")
            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.Retest
                ' A retest starts a new ISM acquisition, whose completion comes back through
                ' myCameraForm_IsmMeasurementsCompleted. Exit Sub skips the light and menu steps
                ' below, while Using still disposes the dialog.
                myCameraForm.IsmAcquire(0)
                Exit Sub
            Case IsmDialogs.WaferFailedDialog.WaferFailedDialogResult.ReviewResults
                ' Review leaves the wafer handshake open and shows the Continue button instead;
                ' the light and menus are left as they are.
                Me.btnContinue.GlowEnabled = True
                Me.btnContinue.Visible = True
                Exit Sub
        End Select
        End Using
        ' Reached only by the four continue/remove choices, or a result none of the cases match.
        If mIsmPlc IsNot Nothing Then mIsmPlc.InternalLight = False
        Me.WindowToolStripMenuItem.Enabled = True
        Me.HelpToolStripMenuItem.Enabled = True
    End Sub
    ''' <summary>
    ''' Moves the fringe motion axis to the absolute position (0 mil, 400 mil) unless ISM is
    ''' simulated, then extends the PLC pins. The flag decides whether the pin call waits until the
    ''' pins are extended.
    ''' </summary>
    Private Sub ConfigureIsmForLoadUnload(ByVal WaitUntilPinsExtended As Boolean)
        If Not Singleton.SimulateISM Then
            DriverMgr.singleton().drv_fringe_motion().abs_pos(New Single_w_length(0.0, length.mil), New Single_w_length(400.0, length.mil))
        End If
        If mIsmPlc IsNot Nothing Then
            mIsmPlc.ExtendPins(WaitUntilPinsExtended)
        End If
    End Sub


    Private Sub myCameraForm_LaunchThermalProfiler(ByVal sender As Object)
        ShowThermalControlWindow()
    End Sub

    ''' <summary>
    ''' Toggles the metadata window: hidden means show, visible and active means hide, and visible
    ''' but inactive means bring to front.
    ''' </summary>
    Private Sub CameraForm_ShowMetadataSettingsWindow(ByVal sender As Object)
        If Not mfrmMetadata.Visible Then
            mfrmMetadata.Show()
        ElseIf ActiveMdiChild Is mfrmMetadata Then
            mfrmMetadata.Hide()
        Else
            mfrmMetadata.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Copies the metadata held in the user configuration into the metadata settings window.
    ''' </summary>
    Private Sub CameraForm_UpdateMetadataSettingsWindow(ByVal sender As Object)
        mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton().Metadata
    End Sub

    ''' <summary>
    ''' Unlike the metadata window, the camera control window is never hidden here; it is only shown
    ''' or activated.
    ''' </summary>
    Private Sub CameraForm_ShowCameraControlWindow(ByVal sender As Object)
        If Not myCameraControl.Visible Then
            myCameraControl.Show()
        ElseIf Not ActiveMdiChild Is myCameraControl Then
            myCameraControl.Activate()
        End If
    End Sub

    Private Sub myCameraForm_ResetGaugeResultSummary(ByVal sender As Object)
        myGaugeResultSummaryWindow.Reset()
        RecipeProcessor.singleton().ResetOnDemandAcqIndex()
    End Sub

    Private Sub myCameraForm_RecipeAnalyzed(sender As Object, Recipe As AnalysisRecipe)
        ' In per-gauge mode analysed recipes are not added to the gauge result summary.
        If Not mRecipeTool.Mode = VelmeRel.AtalasoftSupport.RecipeTool.ModeValue.PerGauge Then
            myGaugeResultSummaryWindow.AddRecipe(Recipe)
        End If
    End Sub

    Private Sub myCameraForm_ExportGaugeResultSummary(sender As Object, Filename As String)
        myGaugeResultSummaryWindow.Export(Filename)
    End Sub

    ''' <summary>
    ''' A DIC window gets only centring and camera-control requests. It gets no recipe, acquisition
    ''' or result handlers.
    ''' </summary>
    Private Sub NewDICCameraWindow()
        myDICCameraForm = New frmDICcameras
        myDICCameraForm.MdiParent = Me
        myDICCameraForm.Location = New System.Drawing.Point(((Me.ClientSize.Width - myDICCameraForm.Width) / 2), ((Me.ClientSize.Height - Me.MenuStrip1.Height - Me.StatusStrip1.Height - myDICCameraForm.Height) / 2))
        AddHandler myDICCameraForm.CenterMe, AddressOf myCameraForm_CenterMe
        AddHandler myDICCameraForm.ShowCameraControlWindow, AddressOf CameraForm_ShowCameraControlWindow
        InitializeCameraControlWindow()
    End Sub

    ''' <summary>
    ''' A second DIC window is created and positioned only; no handlers are attached and the camera
    ''' control window is not initialized.
    ''' </summary>
    Private Sub NewDIC2CameraWindow()
        myDIC2CameraForm = New frmDICcameras()
        myDIC2CameraForm.MdiParent = Me
        myDIC2CameraForm.Location = New System.Drawing.Point(((Me.ClientSize.Width - myDIC2CameraForm.Width) / 2), ((Me.ClientSize.Height - Me.MenuStrip1.Height - Me.StatusStrip1.Height - myDIC2CameraForm.Height) / 2))
    End Sub

    ''' <summary>
    ''' Follows NewCameraWindow without the ISM branch, using its own thermal profiler handler.
    ''' After the driver's region of interest is set, the recipe tool is switched to DFP mode. The
    ''' standby handler is attached only for some equipment values, and XY calibration is checked
    ''' once everything is wired.
    ''' </summary>
    Private Sub NewDFPCameraWindow()

        myDFPCameraForm = New frmDFPCamera
        myDFPCameraForm.MdiParent = Me
        myDFPCameraForm.Location = New System.Drawing.Point(((Me.ClientSize.Width - myDFPCameraForm.Width) / 2), ((Me.ClientSize.Height - Me.MenuStrip1.Height - Me.StatusStrip1.Height - myDFPCameraForm.Height) / 2))
        AddHandler myDFPCameraForm.BeginAcquisition, AddressOf myCameraForm_BeginAcquisition
        AddHandler myDFPCameraForm.MeasurementCompleted, AddressOf myCameraForm_MeasurementCompleted
        AddHandler myDFPCameraForm.LaunchThermalProfiler, AddressOf myDFPCameraForm_LaunchThermalProfiler
        AddHandler myDFPCameraForm.CenterMe, AddressOf myCameraForm_CenterMe
        AddHandler myDFPCameraForm.ShowCameraControlWindow, AddressOf CameraForm_ShowCameraControlWindow
        AddHandler myDFPCameraForm.ShowMetadataSettingsWindow, AddressOf CameraForm_ShowMetadataSettingsWindow
        AddHandler myDFPCameraForm.UpdateMetadataSettingsWindow, AddressOf CameraForm_UpdateMetadataSettingsWindow

        myDFPCameraForm.RecipeTool = mRecipeTool

        InitializeCameraControlWindow()

        If Not String.IsNullOrWhiteSpace(UserConfiguration.Singleton().DefaultRecipeFile) Then
            If Not File.Exists(UserConfiguration.Singleton().DefaultRecipeFile) Then
                MessageBox.Show("The previously assigned Default Recipe File" + vbCr + vbCr + UserConfiguration.Singleton().DefaultRecipeFile + vbCr + vbCr + "no longer exists.", "Surface Measurement Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                UserConfiguration.Singleton().DefaultRecipeFile = String.Empty
            Else
                Try
                    mRecipeTool.LoadRecipe(New akx_recipe(UserConfiguration.Singleton().DefaultRecipeFile))
                Catch ex As Exception
                    MessageBox.Show("There was an error loading the previously assigned Default Recipe File" + vbCr + vbCr + UserConfiguration.Singleton().DefaultRecipeFile + vbCr + vbCr, "Surface Measurement Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    UserConfiguration.Singleton().DefaultRecipeFile = String.Empty
                End Try
            End If
        Else
            mRecipeTool.LoadRecipe(DefaultRecipe)
        End If

        DriverMgr.singleton().drv_camera().RegionOfInterest = mRecipeTool.Regions
        mRecipeTool.DFPmode = True

        AddHandler myDFPCameraForm.RecipeAnalyzed, AddressOf myCameraForm_RecipeAnalyzed
        AddHandler myDFPCameraForm.ExportGaugeResultSummary, AddressOf myCameraForm_ExportGaugeResultSummary
        AddHandler myDFPCameraForm.ResetGaugeSummary, AddressOf myCameraForm_ResetGaugeResultSummary

        Select Case AnalysisEngine.singleton.Equipment
            ' Case ranges are inclusive, so Equipment values 18 to 19 and 26 to 29 get the standby
            ' handler.
            Case CType(18, AnalysisEngine.Equipment_t) To CType(19, AnalysisEngine.Equipment_t), CType(26, AnalysisEngine.Equipment_t) To CType(29, AnalysisEngine.Equipment_t)
                AddHandler myDFPCameraForm.SetProjectorToStandby, AddressOf myDFPCameraForm_SetProjectorToStandby
        End Select

        Singleton.CameraControlWindow.CheckForXyCalibration()
    End Sub

    Private Sub myDFPCameraForm_SetProjectorToStandby(ByVal sender As Object)
        ' A zero inactivity time selects the message that gives no inactivity reason.
        SetProjectorToStandby(TimeSpan.Zero)
    End Sub

    Private Sub myDFPCameraForm_LaunchThermalProfiler(ByVal sender As Object)
        ShowThermalControlWindow()
    End Sub

    ''' <summary>
    ''' Steps run in order: idle events off, camera paused, projector standby, blocking dialog, then
    ''' standby cleared. Only Resume (OK) reconnects the projector, updates the projector
    ''' configurator, restarts live view and turns idle events back on. Quit (Cancel) exits the
    ''' application.
    ''' </summary>
    Private Sub SetProjectorToStandby(ByVal InactivityTime As TimeSpan)
        Dim DialogInfo As String
        Dim Msg As String

        ' Load UI dialog with message
        If InactivityTime = TimeSpan.Zero Then
            DialogInfo = "The projector has been put in 'Standby' mode." + vbLf + vbLf + "Press 'Resume' to re-activate the projector and continue using the software or 'Quit' to exit the program."
            Msg = "Putting the projector in 'Standby' mode..."
        Else
            ' Minutes are rounded down, so 90 seconds of inactivity reads as "1 minutes".
            DialogInfo = "The projector has been put in 'Standby' mode due to " _
                       + CStr(Math.Floor(InactivityTime.TotalMinutes)) + " minutes of program inactivity." + vbLf + vbLf _
                       + "Press 'Resume' to re-activate the projector and continue using the software or 'Quit' to exit the program."
            Msg = "Putting the projector in 'Standby' mode due to " + CStr(Math.Floor(InactivityTime.TotalMinutes)) + " minutes of program inactivity..."
        End If

        LogFile.info("SurfaceMeasurement", Msg)

        ' Disable ApplicationIdle event until resume is called
        Singleton.ApplicationIdle.Enabled = False

        ' Pause acquisition
        DriverMgr.singleton().drv_camera().pause()

        ' Put projector into standby mode
        DriverMgr.singleton().drv_camera_trigger().standby(True)

        LogFile.info("SurfaceMeasurement", Msg + "done.")

        ' Given time to let user respond
        Dim dlg As New DfpProjectorStandbyDialog()

        ' Disable auto "Resume" close button
        dlg.ResumeDisabledTime = DriverMgr.singleton().drv_camera_trigger.global_properties(ICameraTriggerDriver.PropertyName.StandbyDelay).val

        ' Pop up dialog informing user that projector is entering standby mode
        ' Use Me instead of ActiveForm so we don't pop on top of a dialog, e.g. ExportManager
        dlg.TopMost = True
        Dim owner As IWin32Window
        ' When the thermal profiler is the active form, the dialog is parented to it and titled to
        ' match; otherwise the main form owns it.
        If (myThermalProfiler IsNot Nothing) AndAlso Object.ReferenceEquals(Form.ActiveForm, myThermalProfiler) Then
            dlg.Text = "Thermal Profiler"
            owner = myThermalProfiler
        Else
            dlg.Text = "Surface Measurement"
            owner = Me
        End If
        dlg.Info = DialogInfo

        ' ShowDialog blocks until the user answers, and the dialog is disposed right after.
        Dim res As DialogResult = dlg.ShowDialog(owner)
        dlg.TopMost = False
        dlg.Dispose()

        ' Turn off projector standby mode
        DriverMgr.singleton().drv_camera_trigger().standby(False)

        ' Standby has already been cleared for both answers before this branch runs.
        Select Case res
            Case DialogResult.OK
                LogFile.info("SurfaceMeasurement", "Resuming projector from 'Standby' state...")

                ' turn projector back on
                DriverMgr.singleton().drv_camera_trigger().reconnectProjector(1)

                ' update Configuration window
                frmDFPCamera.ProjectorConfigurator.Singleton().Update(Me)

                ' Resume acquisition
                frmDFPCamera.StartLiveView()

                ' Re-enable ApplicationIdle event
                Singleton.ApplicationIdle.Enabled = True

                LogFile.info("SurfaceMeasurement", "Resuming projector from 'Standby' state...done.")


            Case DialogResult.Cancel
                LogFile.info("SurfaceMeasurement", "Quitting application via DFP 'Standby' dialog.")
                ExitApplication(False)
        End Select
    End Sub

#End Region

End Class
