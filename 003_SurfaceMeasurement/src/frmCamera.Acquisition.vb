Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.PartTracking
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Velmerel.StudioControls

''' <summary>
''' The camera window's start (what its pieces use and never create, the handlers nothing wires,
''' its live view), the measurement it starts (Acquire) and the modes that measure one region
''' (accuracy check, fringe-value and DAQ fringe-height calibration).
''' </summary>
Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

    ''' <summary>The phase amplitude of the camera's 12-bit frames is at most half their range.</summary>
    Friend Const CameraMaxPhaseAmplitude As Single = 4095.0F / 2

    ''' <summary>
    ''' The mode and the camera resolution are set before any region is built from them.
    ''' StartLiveView comes last, after the regions, menus and grating are in place.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ResultWindow = New Dictionary(Of Guid, frmMultiROIDIsplay)
        OutputWriters = New Dictionary(Of OutputWriter, frmMultiROIDIsplay)
        ' Taken once, when the window is built. Later changes of user or elevation are not seen.
        AdministratorUser = IsAdministratorUser()
        mMode = ModeValue.Standard
        ' This resolution sizes the default search area and limits the ROI edit dialog.
        myCameraResolution = DriverMgr.singleton.drv_camera().resolution
        ' 4095 / 2 = 2047.5. The phase amplitude dialog is created with this limit below.
        mMaxAmplitude = CameraMaxPhaseAmplitude
        mMouseDownLocation = New Point(-1, -1)

        myZoomTool = New ZoomTool With {.Viewer = annvwrImageDisplay}
        AddHandler myZoomTool.MenuOpening, AddressOf myZoomTool_MenuOpening
        AddHandler myZoomTool.WindowReset, AddressOf myZoomTool_WindowReset
        AddHandler myZoomTool.ZoomToTarget, AddressOf myZoomTool_ZoomToTarget
        AddHandler myZoomTool.SizeWindowToTarget, AddressOf myZoomTool_SizeWindowToTarget
        ' Region selection on the viewer is followed through its annotation controller.
        mAnnotationController = annvwrImageDisplay.Annotations
        AddHandler mAnnotationController.SelectionChanged, AddressOf mAnnotationController_SelectionChanged

        ' The recipe tool's menu takes these (RecipeTool); the one-region modes use the viewer's own menu.
        AcquireContextMenuItem = New ToolStripMenuItem("Acquire", Nothing, AddressOf AcquireContextMenuItem_Click) With {.ShortcutKeyDisplayString = "F12"}
        SaveFullFieldImageContextMenuItem = New ToolStripMenuItem("Save Full Field Image...", Nothing, AddressOf SaveFullFieldImageContextMenuItem_Click)
        tsmiAcquire = New ToolStripMenuItem("Acquire", Nothing, AddressOf tsmiAcquire_Click) With {.ShortcutKeyDisplayString = "F12"}
        tsmiSquareROIBounds = New ToolStripMenuItem("Square ROI Bounds", Nothing, AddressOf tsmiSquareBounds_Click)
        ctxmnuAnnotateViewer = New ContextMenuStrip()
        ' SetMode makes this the viewer's menu in the one-region modes. In the standard mode the
        ' viewer uses the recipe tool's menu.
        ctxmnuAnnotateViewer.Items.AddRange(New ToolStripItem() {tsmiAcquire, tsmiSquareROIBounds})

        EditGratingToolStripMenuItem = New ToolStripMenuItem("Edit Grating...", Nothing, AddressOf EditGratingToolStripMenuItem_Click)
        CalibrateFringeValueToolStripMenuItem = New ToolStripMenuItem("Calibrate Fringe Value...", Nothing, AddressOf CalibrateFringeValueToolStripMenuItem_Click)
        CalibrateDAQFringeHeightToolStripMenuItem = New ToolStripMenuItem("Calibrate DAQ Fringe Height...", Nothing, AddressOf CalibrateDAQFringeHeightToolStripMenuItem_Click)
        ' These grating commands sit under the grating status button, which is enabled only while
        ' the collection holds a grating.
        tssbGrating.DropDownItems.AddRange(New ToolStripItem() {EditGratingToolStripMenuItem, New ToolStripSeparator(), CalibrateFringeValueToolStripMenuItem, CalibrateDAQFringeHeightToolStripMenuItem})

        tsslOrientation = New ToolStripStatusLabel() With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        AddHandler tsslOrientation.Click, AddressOf tsslOrientation_Click
        ' Shows Unspecified until a lateral resolution is configured.
        tsslLateralResolution = New ToolStripStatusLabel("Lateral Resolution: " & If(UserConfiguration.Singleton.LateralResolution Is Nothing, "Unspecified", UserConfiguration.Singleton.LateralResolution.ToString())) With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        AddHandler tsslLateralResolution.Click, AddressOf tsslLateralResolution_Click
        tsslZoom = New ToolStripStatusLabel("Zoom: 100%") With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        StatusStrip1.Items.AddRange(New ToolStripItem() {tsslOrientation, tsslLateralResolution, tsslZoom})
        ' Runs the selection handler once with no regions selected, so the window starts in its
        ' nothing-selected state.
        mRecipeTool_RegionSelectionChanged(Me, New AnnotationUI() {})
        lblLiveViewSuspended = New Label With {.Text = "Live View Suspended", .AutoSize = True, .Location = New Point(8, 8),
                                               .Font = New Font(Font.FontFamily, 16), .ForeColor = Color.Yellow, .BackColor = Color.Black}

        LateralResolutionDialog = New frmLateralResolution()
        mPhaseAmplitudeAdjustmentDialog = New frmPhaseAmplitude(mMaxAmplitude)
        myOrientationDialog = New frmOrientationDialog()
        mEditROIdialog = New EditROIdialog() With {.SizeLimit = myCameraResolution}
        ' A global hook sees key presses even while another window has the focus.
        myGlobalKeyboardHook = New MouseKeyboardActivityMonitor.KeyboardHookListener(New MouseKeyboardActivityMonitor.WinApi.GlobalHooker())
        AddHandler myGlobalKeyboardHook.KeyDown, AddressOf myGlobalKeyboardHook_KeyDown
        ' Engine_DAQ_IMAGE_Handler restarts this timer on every image, so the outline returns
        ' about 500 ms after the last image of the series.
        DelayTimer = New System.Windows.Forms.Timer With {.Interval = 500}
        ' Placeholder bitmaps of 160 x 60 pixels. The window keeps them for its whole life.
        MissingPartImage = TextImage("Missing Part")
        CodeScanFailureImage = TextImage("Code Scan Failure")

        ' The region the one-region modes measure; in the standard mode it is the part-tracking search area.
        PartTrackingSearchAreaPen = New AnnotationPen(Color.Blue) With {.Width = 2}
        ' One pen per mode. ResetROIAppearance puts the matching one on the region.
        AccuracyPen = New AnnotationPen(Color.Lime) With {.Width = 2}
        CalibrationPen = New AnnotationPen(Color.Magenta) With {.Width = 2}
        StandardPen = New AnnotationPen(Color.Yellow)
        ROISearchAreaLayer = New LayerAnnotation With {.Name = "Search Area"}
        ' The search area, the step-height planes and the model outline all live in this single
        ' layer.
        annvwrImageDisplay.Annotations.Layers.Add(ROISearchAreaLayer)
        myRegionOfInterest = NewRegion("Search Area", PartTrackingSearchAreaPen)
        ' Integer division centres a region half the field in size. For example, 1280 x 1024 gives
        ' a location of (320, 256) and a size of 640 x 512.
        myRegionOfInterest.Location = New PointF(myCameraResolution.Width \ 4, myCameraResolution.Height \ 4)
        myRegionOfInterest.Size = New SizeF(myCameraResolution.Width \ 2, myCameraResolution.Height \ 2)
        ' Region A and Region B are only built here. SetMode shows them only in the modes that
        ' measure a step.
        calUpperPlane = NewRegion("Region A", StandardPen)
        calLowerPlane = NewRegion("Region B", StandardPen)

        AddHandler Activated, AddressOf frmCamera_Activated
        AddHandler FormClosing, AddressOf frmCamera_FormClosing
        AddHandler Shown, AddressOf frmCamera_Shown

        ' The current grating (the user's, else the first defined); the first-run wizard (Shown) adds one when there is none.
        tssbGrating.Enabled = GratingCollection.Singleton.Count > 0
        ' Without a grating, only the status information is updated, and the grating menu stays
        ' disabled.
        If GratingCollection.Singleton.Count > 0 Then
            Dim serial As String = UserConfiguration.Singleton.Grating
            ' A saved serial number that is empty, or no longer in the collection (index below 0),
            ' falls back to the first grating.
            If String.IsNullOrEmpty(serial) OrElse GratingCollection.Singleton.IndexWithSerialNumber(serial) < 0 Then serial = GratingCollection.Singleton(0).SerialNumber
            SetCurrentGrating(serial)
        Else
            UpdateGratingStatusInfo()
        End If

        ' Live view starts only after the grating and the regions exist.
        StartLiveView()
    End Sub

    ''' <summary>Calibrations are for the ENGINEER user (or an administrator).</summary>
    Friend Shared Function IsAdministratorUser() As Boolean
        ' The user-name comparison ignores case. Running elevated is enough on its own.
        Return String.Equals(Environment.UserName, "ENGINEER", StringComparison.OrdinalIgnoreCase) OrElse AdministratorCheck.IsRunningAsAdmin()
    End Function

    Private Function NewRegion(Name As String, Outline As AnnotationPen) As AkroRectangleAnnotation
        ' Rotation and mirroring are turned off, so the region stays an axis-aligned rectangle
        ' that can be passed on as a plain rectangle.
        Dim region As New AkroRectangleAnnotation With {.Name = Name, .CanRotate = False, .CanMirror = False}
        ' CType throws if the annotation's data is of another type. The outline is set through
        ' that data.
        CType(region.Data, TelrovexAnnotationData).Outline = Outline
        Return region
    End Function

    ''' <summary>
    ''' The caller owns and keeps the returned bitmap. Only the Graphics and the Font are disposed
    ''' here.
    ''' </summary>
    Private Shared Function TextImage(Text As String) As Bitmap
        Dim image As New Bitmap(160, 60)
        Using g As Graphics = Graphics.FromImage(image), f As New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)
            g.Clear(Color.Black)
            TextRenderer.DrawText(g, Text, f, New Rectangle(0, 0, image.Width, image.Height), Color.Red, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Using
        Return image
    End Function

#Region "Acquire"

    ''' <summary>
    ''' Starts a measurement on the engine: of the recipe tool's recipe in the standard mode (with
    ''' TrackParts only the parts are located, with AcquireImageModel only the part-tracking model
    ''' is grabbed), of the one region in the other modes. ANALYSIS_START / ROI_ANALYZED /
    ''' ANALYSIS_END then show it in a result window.
    ''' </summary>
    Public Sub Acquire(ByVal SpecializedPartTrackingFunction As SpecializedPartTrackingFunctionValue)
        ' The one-region modes skip the metadata check, the recipe copy and part tracking. The
        ' function is forced to DoNothing so that nothing later treats the run as tracking or as a
        ' model grab.
        If mMode <> ModeValue.Standard Then
            ' The one-region modes measure the same way on every station; IsmAcquire holds that
            ' path (its pin check applies only where an ISM PLC is running).
            mSpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.DoNothing
            IsmAcquire(MeasurementIndex)
            Return
        End If
        Dim MetadataProblem As String = frmMain.MetadataCheck()
        ' Missing metadata blocks only a full measurement. Tracking alone and the model grab run
        ' without it.
        If SpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.DoNothing AndAlso Not String.IsNullOrEmpty(MetadataProblem) Then
            MessageBox.Show(MetadataProblem, "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            RaiseEvent ShowMetadataSettingsWindow(Me)
            Return
        End If
        mSpecializedPartTrackingFunction = SpecializedPartTrackingFunction

        Try
            ' BeginAcquisition is raised before the window is locked. The outer Catch raises
            ' MeasurementCompleted to match it when starting fails.
            RaiseEvent BeginAcquisition(Me, mMode)
            StatusStrip1.Enabled = False
            annvwrImageDisplay.Enabled = False
            SaveFullFieldImageToolStripMenuItem.Enabled = False
            Cursor = Cursors.WaitCursor
            ' Parts from the previous run are cleared, and the layer is unlocked for the new ones.
            If TrackedPartsLayer IsNot Nothing Then
                TrackedPartsLayer.Items.Clear()
                TrackedPartsLayer.Security.Unlock()
            End If
            If UserConfiguration.Singleton.CloseAllWindowsOnAcquire Then CloseAllSiblings(True)

            ' The tool's edits are written into its recipe before OnDemandRecipe copies it.
            mRecipeTool.UpdateRecipe()
            SetPartTracking(myPartTrackingForm, SpecializedPartTrackingFunction)
            ' Results are saved only for a full measurement, and then only if autosave is on.
            RecipeProcessor.singleton.AkxRecipe = OnDemandRecipe(mRecipeTool, SurfaceGraphFooterTemplate(), SpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.DoNothing)
            ' This must follow OnDemandRecipe: the recipe has already taken the metadata values,
            ' and clearing them before would write empty ids into it.
            If ClearRequiredMetadata() Then RaiseEvent UpdateMetadataSettingsWindow(Me)

            Try
                ' A failure to start the engine is fatal. After the message, End stops the process
                ' at once, so the outer Catch never sees this exception.
                AnalysisEngine.singleton.cmdAcquire()
            Catch AcquisitionException As Exception
                ' The platform's enum name is shown with its underscores removed.
                MessageBox.Show(AcquisitionException.Message & vbLf & vbLf & "Surface Measurement will now close. Power cycle the " & AnalysisEngine.singleton.BasePlatform.ToString.Replace("_", String.Empty) & " before restarting the software.", "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
            ' Settings are saved only once the engine has accepted the command.
            UserConfiguration.Singleton.Save()
        Catch ex As Exception
            RaiseEvent MeasurementCompleted(Me)
            StatusStrip1.Enabled = True
            annvwrImageDisplay.Enabled = True
            SaveFullFieldImageToolStripMenuItem.Enabled = True
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' With part tracking on, the tracker finds the parts in its search area; tracking alone or
    ''' grabbing the image model skips the recipe's analysis.
    ''' </summary>
    Friend Shared Sub SetPartTracking(Tracker As frmPartTracker, SpecializedPartTrackingFunction As Integer)
        ' Tracking needs a tracker that is enabled and a function other than AcquireImageModel.
        ' DoNothing tracks and analyses, TrackParts tracks and skips analysis, and
        ' AcquireImageModel neither tracks nor analyses.
        Dim tracking As Boolean = Tracker IsNot Nothing AndAlso Tracker.PartTrackingEnabled AndAlso SpecializedPartTrackingFunction <> SpecializedPartTrackingFunctionValue.AcquireImageModel
        RecipeProcessor.singleton.PartTracker = If(tracking, Tracker, Nothing)
        RecipeProcessor.singleton.TrackedPartsGroup = If(tracking, RecipeTool.TrackedPartsGroupName, String.Empty)
        ' Baseline occurrences are forgotten at the start of each measurement.
        RecipeProcessor.singleton.BaselineOccurrence.Clear()
        RecipeProcessor.singleton.SkipRecipeAnalysis = SpecializedPartTrackingFunction <> SpecializedPartTrackingFunctionValue.DoNothing
    End Sub

    ''' <summary>
    ''' The recipe an on-demand measurement runs: a copy of the recipe tool's, whose data, image,
    ''' graph and report outputs give way to those the autosave settings ask for (saved only with
    ''' SaveResults), with the metadata and the camera exposure.
    ''' </summary>
    Friend Shared Function OnDemandRecipe(Tool As RecipeTool, GraphFooterTemplate As String, SaveResults As Boolean) As akx_recipe
        ' The work is done on a copy, so the removals and additions below never touch the recipe
        ' tool's own outputs.
        Dim akxRecipe As New akx_recipe(Tool.Recipe, AnalysisRecipeBase.CopyFilter.AllInstances)
        Dim settings As UserConfiguration = UserConfiguration.Singleton
        RecipeProcessor.singleton.SaveResults = SaveResults AndAlso settings.OnDemandAutosaveEnabled
        If RecipeProcessor.singleton.SaveResults Then
            Dim outputs As List(Of OutputConfig) = akxRecipe.OnDemand.LocalOutputConfig
            ' Every existing output of these seven kinds is dropped, so only the kinds the
            ' settings ask for below remain, each added once.
            outputs.RemoveAll(Function(x) TypeOf x Is OutputConfigAkxPhase OrElse TypeOf x Is OutputConfigAkxDisp OrElse TypeOf x Is OutputConfigSurfaceImage OrElse
                                  TypeOf x Is OutputConfigPhaseImage OrElse TypeOf x Is OutputConfigDisplacementImage OrElse TypeOf x Is OutputConfigSurfaceGraph OrElse TypeOf x Is OutputConfigRecipeReport)
            Dim singleRun As Boolean = Tool.Mode = RecipeTool.ModeValue.SingleRun
            ' In single-run mode the results that are saved are those of the chosen grades (alternatives of one list).
            Dim conditions As New ConditionList(ConditionListType.And)
            If singleRun Then
                ' The saved file setting is cast to the recipe tool's mode. For example,
                ' OnPassOrFailResult adds Pass and Fail, OnPassOrFailOrWarningResult adds all
                ' three, and NeverSave adds Never.
                Dim mode As RecipeTool.FileSavingModeValue = CType(settings.RtaSettings.SaveFileSettings, RecipeTool.FileSavingModeValue)
                If mode = RecipeTool.FileSavingModeValue.NeverSave Then conditions.Add(New Condition(ConditionType.Never))
                If mode = RecipeTool.FileSavingModeValue.OnPassResult OrElse mode = RecipeTool.FileSavingModeValue.OnPassOrFailResult OrElse mode = RecipeTool.FileSavingModeValue.OnPassOrFailOrWarningResult Then conditions.Add(New Condition(ConditionType.Pass))
                If mode = RecipeTool.FileSavingModeValue.OnWarningResult OrElse mode = RecipeTool.FileSavingModeValue.OnWarningOrFailResult OrElse mode = RecipeTool.FileSavingModeValue.OnPassOrFailOrWarningResult Then conditions.Add(New Condition(ConditionType.Warning))
                If mode = RecipeTool.FileSavingModeValue.OnFailResult OrElse mode = RecipeTool.FileSavingModeValue.OnPassOrFailResult OrElse mode = RecipeTool.FileSavingModeValue.OnWarningOrFailResult OrElse mode = RecipeTool.FileSavingModeValue.OnPassOrFailOrWarningResult Then conditions.Add(New Condition(ConditionType.Fail))
            End If
            ' The same condition list is attached to each output added this way, and only when it
            ' has conditions. Outside single-run mode the list is empty, so these outputs have no
            ' save condition.
            Dim add = Sub(Output As OutputConfig)
                          If conditions.Conditions.Count > 0 Then Output.SaveCondition.Add(conditions)
                          outputs.Add(Output)
                      End Sub
            ' Without a file type, no data file is added. Active data gives a phase file and delta
            ' data a displacement file.
            If settings.OnDemandAutosaveFiletype.HasValue Then
                Select Case settings.OnDemandAutosaveFiletype.Value
                    Case frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.ActiveData
                        add(New OutputConfigAkxPhase)
                    Case frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.DeltaData
                        add(New OutputConfigAkxDisp)
                End Select
            End If
            If settings.ImageFilesToSave.SurfaceImage Then add(New OutputConfigSurfaceImage)
            If settings.ImageFilesToSave.PhaseImage Then add(New OutputConfigPhaseImage)
            If settings.ImageFilesToSave.DisplacementImage Then add(New OutputConfigDisplacementImage)
            ' The 3D graph is added when asked for, or when a single-run report has content.
            If settings.ImageFilesToSave._3dGraphImage OrElse (singleRun AndAlso settings.RtaSettings.ReportContent <> OutputConfigRecipeReport.ContentValue.None) Then
                Dim graph As New OutputConfigSurfaceGraph With {.TitleTemplate = "<AcquireTimestamp>" & ControlChars.Lf & "<RoiName>", .FooterTemplate = GraphFooterTemplate}
                graph.SceneSettings3D.zUnit = units.length.create(settings.SurfaceUnits.ToString)
                ' Decimal places follow the unit: 2 for mils, 1 for microns, 0 for any other unit.
                graph.SceneSettings3D.zDecimalPlaces = If(graph.SceneSettings3D.zUnit = units.length.mil, 2, If(graph.SceneSettings3D.zUnit = units.length.micron, 1, 0))
                add(graph)
            End If
            If singleRun AndAlso (settings.RtaSettings.ReportSummary OrElse settings.RtaSettings.ReportContent <> OutputConfigRecipeReport.ContentValue.None) Then
                ' The report bypasses add, so it gets no save condition from the chosen grades.
                outputs.Add(New OutputConfigRecipeReport With {.FilenameSuffix = "Recipe Report", .Summary = settings.RtaSettings.ReportSummary, .Content = settings.RtaSettings.ReportContent})
            End If
            ' The most recent template is the list's first entry. The built-in default is used
            ' when the list is empty.
            RecipeProcessor.singleton.SavePath = If(settings.RecentOnDemandAutosaveOutputPathTemplate.Count > 0, settings.RecentOnDemandAutosaveOutputPathTemplate(0), AutosaveSettings.DefaultOutputPathTemplate)
            RecipeProcessor.singleton.SaveFilename = If(settings.RecentOnDemandAutosaveFilenameTemplate.Count > 0, settings.RecentOnDemandAutosaveFilenameTemplate(0), AutosaveSettings.DefaultFilenameTemplate)
        End If

        ' The metadata and the exposure are set whether or not results are saved.
        akxRecipe.SetLotId(settings.Metadata.LotId)
        akxRecipe.SetOperatorId(settings.Metadata.OperatorId)
        akxRecipe.SetProductId(settings.Metadata.ProductId)
        akxRecipe.SetSerialNumberId(settings.Metadata.SerialNumberId)
        akxRecipe.SetTestId(settings.Metadata.TestId)
        Dim cameraControl As frmCameraControl = Globals.Singleton.CameraControlWindow
        If cameraControl IsNot Nothing AndAlso cameraControl.DualExposureSupported AndAlso cameraControl.DualExposureEnabled Then
            ' With dual exposure, both exposures are scaled by the brightness factor and joined as
            ' "first,second".
            akxRecipe.ExposureTime = CSng(cameraControl.DualExposure_Exp1 * frmCameraControl.BrightnessParameter_ScaleFactor).ToString & "," & CSng(cameraControl.DualExposure_Exp2 * frmCameraControl.BrightnessParameter_ScaleFactor).ToString
        Else
            akxRecipe.ExposureTime = DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val
        End If
        Return akxRecipe
    End Function

    ''' <summary>Required metadata is entered anew for each measurement; True when any was cleared.</summary>
    Friend Shared Function ClearRequiredMetadata() As Boolean
        With UserConfiguration.Singleton.Metadata
            ' True whenever any field is required, even if that field was already empty.
            Dim cleared As Boolean = .ProductIdRequired OrElse .LotIdRequired OrElse .OperatorIdRequired OrElse .TestIdRequired
            If .ProductIdRequired Then .ProductId = String.Empty
            If .LotIdRequired Then .LotId = String.Empty
            If .OperatorIdRequired Then .OperatorId = String.Empty
            If .TestIdRequired Then .TestId = String.Empty
            Return cleared
        End With
    End Function

#End Region

#Region "Modes"

    ''' <summary>
    ''' Switches between the recipe's regions (standard mode) and the one region the accuracy check
    ''' and the grating calibrations measure: the recipe layer, its selection handling and its menu
    ''' give way to myRegionOfInterest (with the step-height planes where a step is measured) and
    ''' the viewer's own menu, and the camera follows that region.
    ''' </summary>
    Private Sub SetMode(NewMode As ModeValue)
        ' Re-entering the current mode does nothing, so the saved standard title is never
        ' overwritten with a calibration title.
        If NewMode = mMode Then Return
        If mMode = ModeValue.Standard Then NonCalibrateModeWindowTitle = Text
        mMode = NewMode
        ' The planes are always removed first, so the modes that show them never add them twice.
        ROISearchAreaLayer.Items.Remove(calUpperPlane)
        ROISearchAreaLayer.Items.Remove(calLowerPlane)
        If NewMode = ModeValue.Standard Then
            ' In the standard mode the search area stays on screen only while part tracking is
            ' enabled.
            If Not (myPartTrackingForm IsNot Nothing AndAlso myPartTrackingForm.PartTrackingEnabled) Then ROISearchAreaLayer.Items.Remove(myRegionOfInterest)
            annvwrImageDisplay.ContextMenuStrip = mRecipeTool.ContextMenuStrip
            Text = NonCalibrateModeWindowTitle
            ' The camera goes back to the recipe's regions.
            DriverMgr.singleton.drv_camera().RegionOfInterest = mRecipeTool.Regions()
        Else
            If Not ROISearchAreaLayer.Items.Contains(myRegionOfInterest) Then ROISearchAreaLayer.Items.Add(myRegionOfInterest)
            ' The DAQ fringe-height calibration measures the region alone. The accuracy check and
            ' the fringe-value calibration also use the two step-height planes, placed inside the
            ' region.
            If NewMode <> ModeValue.CalibrateDAQFringeHeight Then
                ROISearchAreaLayer.Items.Add(calUpperPlane)
                ROISearchAreaLayer.Items.Add(calLowerPlane)
                PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location, myRegionOfInterest.Size))
            End If
            annvwrImageDisplay.ContextMenuStrip = ctxmnuAnnotateViewer
            Text = "Camera - " & If(NewMode = ModeValue.AccuracyCheck, "Accuracy Check", If(NewMode = ModeValue.CalibrateFringeValue, "Fringe Value Calibration", "DAQ Fringe Height Calibration"))
            ' Called by hand so the camera's region follows myRegionOfInterest as soon as the mode
            ' starts.
            myRegionOfInterest_Changed(Me, EventArgs.Empty)
        End If
        mRecipeTool.Visible = NewMode = ModeValue.Standard
        mRecipeTool_RegionSelectionChanged(Me, New AnnotationUI() {})
        ' In the DAQ fringe-height calibration, only the grating items remain in the status strip.
        NonGratingStatusStripItemsVisible(NewMode <> ModeValue.CalibrateDAQFringeHeight)
        CalibrateFringeValueToolStripMenuItem.Checked = NewMode = ModeValue.CalibrateFringeValue
        CalibrateDAQFringeHeightToolStripMenuItem.Checked = NewMode = ModeValue.CalibrateDAQFringeHeight
        ResetROIAppearance()
    End Sub

    ''' <summary>The region's outline in the colour of the mode.</summary>
    Private Sub ResetROIAppearance()
        ' The blue part-tracking pen is the default for the standard mode.
        Dim outline As AnnotationPen = PartTrackingSearchAreaPen
        If mMode = ModeValue.AccuracyCheck Then outline = AccuracyPen
        If mMode = ModeValue.CalibrateFringeValue OrElse mMode = ModeValue.CalibrateDAQFringeHeight Then outline = CalibrationPen
        CType(myRegionOfInterest.Data, TelrovexAnnotationData).Outline = outline
        annvwrImageDisplay.Refresh()
    End Sub

    ''' <summary>Each image of the DAQ fringe-height series flashes the region it is taken of; DelayTimer puts the outline back.</summary>
    Private Sub Engine_DAQ_IMAGE_Handler(e As EventImage)
        ' A fresh white pen, 3 wide, marks the image being taken. The timer then puts the mode's
        ' outline back.
        CType(myRegionOfInterest.Data, TelrovexAnnotationData).Outline = New AnnotationPen(Color.White) With {.Width = 3}
        annvwrImageDisplay.Refresh()
        ' Stop then Start restarts the interval, so an image series keeps the flash lit until it
        ' ends.
        DelayTimer.Stop()
        DelayTimer.Start()
    End Sub

    ''' <summary>The fringe value is calibrated on the step of a gauge block of known height; a second click leaves the mode.</summary>
    Private Sub CalibrateFringeValueToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' A second click on the checked item goes back to the standard mode.
        If mMode = ModeValue.CalibrateFringeValue Then
            SetMode(ModeValue.Standard)
            Return
        End If
        ' The height is in mils, between 0.01 and 10000, with 10 as the default. Cancelling leaves
        ' the mode unchanged.
        Dim dialog As New VelmeRel.Controls.NumericalInputDialog With {.Title = "Fringe Value Calibration", .Label = "Block step height (mils):", .Minimum = 0.01D, .Maximum = 10000D, .DecimalPlaces = 3, .Value = 10D}
        If dialog.ShowDialog() <> DialogResult.OK Then Return
        ' The height is stored before the mode is entered.
        myBlockStepHeight = New Single_w_length(CSng(dialog.Value), units.length.mil)
        SetMode(ModeValue.CalibrateFringeValue)
    End Sub

    Private Sub CalibrateDAQFringeHeightToolStripMenuItem_Click(sender As Object, e As EventArgs)
        SetMode(If(mMode = ModeValue.CalibrateDAQFringeHeight, ModeValue.Standard, ModeValue.CalibrateDAQFringeHeight))
    End Sub

    ''' <summary>
    ''' Grating immunity calibration: the flat reference under a new grating is measured over the
    ''' whole field, and the surface the grating itself shows there (a second-order polynomial over
    ''' the field) becomes the grating's compensation surface.
    ''' </summary>
    Private Sub tsmiCalibrateGratingImmunity_Click(sender As Object, e As EventArgs)
        ' There is nothing to calibrate without a current grating.
        If myGrating Is Nothing Then Return
        If MessageBox.Show("Place the flat reference under the grating and press OK to measure it.", "Grating Immunity Calibration", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then Return
        Dim reference As New AnalysisRecipe With {.DataUnit = units.length.mil}
        ' A normalized 0..1 rectangle covers the whole field.
        reference.Children.Add(New ROI("Grating Immunity", New NormalizedRectangle(0, 0, 1, 1)))
        ' Tracking and saving are turned off, so the run measures only the reference.
        SetPartTracking(Nothing, SpecializedPartTrackingFunctionValue.DoNothing)
        RecipeProcessor.singleton.SaveResults = False
        RecipeProcessor.singleton.AkxRecipe = New akx_recipe With {.OnDemand = reference}
        ' A one-shot handler: it removes itself at the first ANALYSIS_END.
        AddHandler EventMgr.singleton.ANALYSIS_END, AddressOf GratingImmunity_ANALYSIS_END
        AnalysisEngine.singleton.cmdAcquire()
    End Sub

    Private Sub GratingImmunity_ANALYSIS_END(e As EventResult)
        RemoveHandler EventMgr.singleton.ANALYSIS_END, AddressOf GratingImmunity_ANALYSIS_END
        ' The displacement of the recipe's only region.
        Dim heights As Displacement = CType(e.RecipeResult.OnDemand.Children(0).Data, akx_disp).disp
        ' The event arrives off the window's thread. Invoke runs the fit, the message boxes and
        ' the grating update on the window's thread.
        Invoke(Sub() SetGratingCompensation(heights))
    End Sub

    Private Sub SetGratingCompensation(Heights As Displacement)
        ' Least squares of z = c00 + c10 x + c01 y + c20 x² + c11 x y + c02 y² (z in mils) over x, y normalized to 0..1.
        Dim a(5, 6) As Double
        For r As Integer = 0 To Heights.rows - 1
            For c As Integer = 0 To Heights.cols - 1
                ' Pixels without data (NaN) are left out of the sums.
                If Single.IsNaN(Heights(r, c)) Then Continue For
                ' Heights without a unit are taken as they are; all other heights are converted to
                ' mils.
                Dim z As Double = If(Heights.unit Is Nothing, Heights(r, c), Heights.unit.convert(Heights(r, c), units.length.mil))
                ' For example, with 5 columns, c = 2 gives x = 0.5. Math.Max keeps a single column
                ' or row from dividing by zero, giving 0.
                Dim x As Double = c / Math.Max(1, Heights.cols - 1), y As Double = r / Math.Max(1, Heights.rows - 1)
                Dim terms() As Double = {1, x, y, x * x, x * y, y * y}
                For i As Integer = 0 To 5
                    For j As Integer = 0 To 5
                        a(i, j) += terms(i) * terms(j)
                    Next
                    a(i, 6) += terms(i) * z
                Next
            Next
        Next
        ' Gauss-Jordan elimination with partial pivoting: each column uses the row at or below it
        ' with the largest magnitude.
        For col As Integer = 0 To 5
            Dim pivot As Integer = col
            For r As Integer = col + 1 To 5
                If Math.Abs(a(r, col)) > Math.Abs(a(pivot, col)) Then pivot = r
            Next
            ' A pivot near zero means the sums cannot fix all six coefficients, for example with
            ' too few valid pixels. The grating is then left unchanged.
            If Math.Abs(a(pivot, col)) < 0.000000000001 Then
                MessageBox.Show("The reference surface could not be measured.", "Grating Immunity Calibration", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            For c As Integer = 0 To 6
                Dim t As Double = a(col, c) : a(col, c) = a(pivot, c) : a(pivot, c) = t
            Next
            ' The column is cleared in every other row, so at the end only the diagonal and column
            ' 6 remain.
            For r As Integer = 0 To 5
                If r = col Then Continue For
                Dim f As Double = a(r, col) / a(col, col)
                For c As Integer = col To 6
                    a(r, c) -= f * a(col, c)
                Next
            Next
        Next
        Dim surface As New polysurf3d With {.Order = 2}
        For i As Integer = 0 To 5
            ' Each coefficient is column 6 over the diagonal, in the term order c00, c10, c01,
            ' c20, c11, c02.
            surface.Coefficients.Add(a(i, 6) / a(i, i))
        Next
        ' The grating gets a new id before its compensation surface changes.
        myGrating.regen_id()
        myGrating.CompensationSurface = surface
        If UserConfiguration.Singleton.LateralResolution IsNot Nothing AndAlso UserConfiguration.Singleton.LateralResolution.Value IsNot Nothing Then
            Dim lres As SizeF_w_length = UserConfiguration.Singleton.LateralResolution.Value
            ' The area is the pixel size times the field in pixels. For example, 0.5 mil over 640
            ' columns is 320 mils wide. It is set only when a lateral resolution is known.
            myGrating.CompensationArea = New RectF_w_length(New RectangleF(0, 0, lres.val.Width * Heights.cols, lres.val.Height * Heights.rows), lres.unit)
        End If
        ' A copy replaces the collection's entry with the same serial number, and the collection
        ' is saved.
        GratingCollection.Singleton(GratingCollection.Singleton.IndexWithSerialNumber(myGrating.SerialNumber)) = New Grating(myGrating)
        GratingCollection.Singleton.Save()
        ' The engine configuration and the user settings take the updated grating.
        ConfigMgr.singleton.Grating = myGrating
        UserConfiguration.Singleton.CurrentGrating = myGrating
        MessageBox.Show("The grating's compensation surface has been measured.", "Grating Immunity Calibration", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "Part tracking"

    ''' <summary>Shows the model outline (the part-tracking model's shape and size) in the middle of the image, for the user to fit to a part.</summary>
    Private Sub ShowModelOutline(Shape As PartTracker.ShapeValue, ModelSize As Size)
        ' The first call hooks the recipe menu once. Later calls only replace the old outline.
        If annModelOutline IsNot Nothing Then
            ROISearchAreaLayer.Items.Remove(annModelOutline)
        Else
            AddHandler mRecipeTool.ContextMenuStrip.Opening, AddressOf ModelOutlineMenu_Opening
        End If
        annModelOutline = VelmeRel.dotAnnotateExtensions.Utility.CreateAnnotation(If(Shape = PartTracker.ShapeValue.Ellipse, VelmeRel.Utility.Shape.Ellipse, VelmeRel.Utility.Shape.Rectangle), "Model Outline", New AnnotationPen(Color.Orange) With {.Width = 2})
        annModelOutline.CanRotate = False
        annModelOutline.Size = ModelSize
        ' The outline is centred in the image. For example, a width of 1280 with a model 200 wide
        ' gives x = 540.
        annModelOutline.Location = New PointF((myCameraResolution.Width - ModelSize.Width) / 2.0F, (myCameraResolution.Height - ModelSize.Height) / 2.0F)
        ROISearchAreaLayer.Items.Add(annModelOutline)
        ' Selecting the outline lets the next right click open its own menu.
        annModelOutline.Selected = True
        annvwrImageDisplay.Refresh()
    End Sub

    ''' <summary>A right click on the selected model outline opens the outline's own menu instead of the recipe's.</summary>
    Private Sub ModelOutlineMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Cancelling stops the recipe's menu from opening when the outline is selected and shown.
        If annModelOutline IsNot Nothing AndAlso annModelOutline.Selected AndAlso ROISearchAreaLayer.Items.Contains(annModelOutline) Then
            e.Cancel = True
            ctxmnuModelOutline.Show(System.Windows.Forms.Cursor.Position)
        End If
    End Sub

    ''' <summary>The search area (myRegionOfInterest) is shown while part tracking is on.</summary>
    Private Sub myPartTrackingForm_PartTrackingEnabledChanged(sender As Object, e As EventArgs)
        Dim enabled As Boolean = myPartTrackingForm.PartTrackingEnabled
        tsslPartTracking.Text = "Part Tracking: " & If(enabled, "Enabled", "Disabled")
        ' Outside the standard mode the region is already shown by SetMode and is left as it is.
        If mMode = ModeValue.Standard Then
            If enabled AndAlso Not ROISearchAreaLayer.Items.Contains(myRegionOfInterest) Then ROISearchAreaLayer.Items.Add(myRegionOfInterest)
            If Not enabled Then ROISearchAreaLayer.Items.Remove(myRegionOfInterest)
            ' The search area is refreshed whenever tracking is turned on.
            If enabled Then UpdateSearchArea()
        End If
        annvwrImageDisplay.Refresh()
    End Sub

#End Region

End Class
