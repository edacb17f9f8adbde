Option Explicit On
Option Strict On

Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Gauges
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.PartTracking
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Velmerel.StudioControls

''' <summary>
''' The DFP camera window's own modes and the delegate of its standby event (the other event
''' delegates are frmCamera's); its start (what its pieces use and never create, the handlers
''' nothing wires, the saved Z calibration, its live fringe view), the measurement it starts
''' (Acquire) with the accuracy-check mode, and the projector configurator's Update.
''' </summary>
Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

    Public Enum DfpComponent
        Camera = 0
        Projector = 1
    End Enum

    Public Enum SpecializedPartTrackingFunctionValue
        DoNothing = 0
        TrackParts = 1 << 4
        AcquireImageModel = 1 << 5
    End Enum

    Public Enum ModeValue
        Standard = 0
        AccuracyCheck = 1
        CalibrateDFP = 2
    End Enum

    Public Delegate Sub SetProjectorToStandbyEventHandler(ByVal sender As Object)

    ''' <summary>The window's title in the standard mode, put back when the accuracy check ends.</summary>
    Private mStandardModeTitle As String

    Public Sub New()
        InitializeComponent()

        ResultWindow = New Dictionary(Of Guid, frmMultiROIDIsplay)
        OutputWriters = New Dictionary(Of OutputWriter, frmMultiROIDIsplay)
        AdministratorUser = frmCamera.IsAdministratorUser()
        mMode = ModeValue.Standard
        myCameraResolution = DriverMgr.singleton.drv_camera().resolution
        mMaxAmplitude = frmCamera.CameraMaxPhaseAmplitude
        mMouseDownLocation = New Point(-1, -1)

        myZoomTool = New ZoomTool With {.Viewer = annvwrImageDisplay}
        AddHandler myZoomTool.MenuOpening, AddressOf myZoomTool_MenuOpening
        AddHandler myZoomTool.WindowReset, AddressOf myZoomTool_WindowReset
        AddHandler myZoomTool.ZoomToTarget, AddressOf myZoomTool_ZoomToTarget
        AddHandler myZoomTool.SizeWindowToTarget, AddressOf myZoomTool_SizeWindowToTarget
        mAnnotationController = annvwrImageDisplay.Annotations
        AddHandler mAnnotationController.SelectionChanged, AddressOf mAnnotationController_SelectionChanged

        ' The recipe tool's menu takes these (RecipeTool); the accuracy check uses the viewer's own menu.
        AcquireContextMenuItem = New ToolStripMenuItem("Acquire", Nothing, AddressOf AcquireContextMenuItem_Click) With {.ShortcutKeyDisplayString = "F12"}
        SaveFullFieldImageContextMenuItem = New ToolStripMenuItem("Save Full Field Image...", Nothing, AddressOf SaveFullFieldImageContextMenuItem_Click)
        CrossHairsContextMenuItem = New ToolStripMenuItem("Crosshairs", Nothing, AddressOf CrossHairsContextMenuItem_Click) With {.CheckOnClick = True}
        Select Case AnalysisEngine.singleton.Equipment
            ' The models whose projector draws the alignment grid (frmMain_GotFocus sets its lines).
            Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP, AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3100, AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300,
                 AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100, AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200, AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300
                tsmiAlignmentGrid = New ToolStripMenuItem("Alignment Grid", Nothing, AddressOf tsmiAlignmentGrid_Click) With {.Checked = UserConfiguration.Singleton.AlignmentGridVisible}
        End Select
        Select Case AnalysisEngine.singleton.Equipment
            ' The models whose projector standby frmMain handles (NewDFPCameraWindow).
            Case CType(18, AnalysisEngine.Equipment_t) To CType(19, AnalysisEngine.Equipment_t), CType(26, AnalysisEngine.Equipment_t) To CType(29, AnalysisEngine.Equipment_t)
                tsmiStandby = New ToolStripMenuItem("Standby", Nothing, AddressOf tsmiStandby_Click)
        End Select
        tsmiAcquire = New ToolStripMenuItem("Acquire", Nothing, AddressOf tsmiAcquire_Click) With {.ShortcutKeyDisplayString = "F12"}
        tsmiSquareROIBounds = New ToolStripMenuItem("Square ROI Bounds", Nothing, AddressOf tsmiSquareBounds_Click)
        ctxmnuAnnotateViewer = New ContextMenuStrip()
        ctxmnuAnnotateViewer.Items.AddRange(New ToolStripItem() {tsmiAcquire, tsmiSquareROIBounds})

        tssbCalibrateDFP = New ToolStripMenuItem("Calibrate...", Nothing, AddressOf tssbCalibrateDFP_Click)
        tsslFieldOfView = New ToolStripStatusLabel() With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        tsslNoXyCalibration = New ToolStripStatusLabel("No XY Calibration") With {.BorderSides = ToolStripStatusLabelBorderSides.Left, .ForeColor = Color.Red}
        tsslOrientation = New ToolStripStatusLabel() With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        AddHandler tsslOrientation.Click, AddressOf tsslOrientation_Click
        tsslZoom = New ToolStripStatusLabel("Zoom: 100%") With {.BorderSides = ToolStripStatusLabelBorderSides.Left}
        StatusStrip1.Items.Insert(0, tssbCalibrateDFP)
        StatusStrip1.Items.AddRange(New ToolStripItem() {tsslOrientation, tsslFieldOfView, tsslNoXyCalibration, tsslZoom})
        mRecipeTool_RegionSelectionChanged(Me, New AnnotationUI() {})
        lblLiveViewSuspended = New Label With {.Text = "Live View Suspended", .AutoSize = True, .Location = New Point(8, 8),
                                               .Font = New Font(Font.FontFamily, 16), .ForeColor = Color.Yellow, .BackColor = Color.Black}

        mPhaseAmplitudeAdjustmentDialog = New frmPhaseAmplitude(mMaxAmplitude)
        myOrientationDialog = New frmOrientationDialog()
        mEditROIdialog = New EditROIdialog() With {.SizeLimit = myCameraResolution}
        DelayTimer = New System.Windows.Forms.Timer With {.Interval = 500}

        ' The region the accuracy check measures; in the standard mode it is the part-tracking search area.
        PartTrackingSearchAreaPen = New AnnotationPen(Color.Blue) With {.Width = 2}
        AccuracyPen = New AnnotationPen(Color.Lime) With {.Width = 2}
        StandardPen = New AnnotationPen(Color.Yellow)
        ROISearchAreaLayer = New LayerAnnotation With {.Name = "Search Area"}
        annvwrImageDisplay.Annotations.Layers.Add(ROISearchAreaLayer)
        myRegionOfInterest = NewRegion("Search Area", PartTrackingSearchAreaPen)
        myRegionOfInterest.Location = New PointF(myCameraResolution.Width \ 4, myCameraResolution.Height \ 4)
        myRegionOfInterest.Size = New SizeF(myCameraResolution.Width \ 2, myCameraResolution.Height \ 2)
        calUpperPlane = NewRegion("Region A", StandardPen)
        calLowerPlane = NewRegion("Region B", StandardPen)
        ' The on-screen copy of the grid the projector draws (one vertical and three horizontal lines).
        AlignmentLayer = New LayerAnnotation With {.Name = "Alignment", .Security = New AnnotationLock()}
        annvwrImageDisplay.Annotations.Layers.Add(AlignmentLayer)
        ConfigureAlignmentLines(1, 3)
        AlignmentLayer.Visible = tsmiAlignmentGrid IsNot Nothing AndAlso tsmiAlignmentGrid.Checked

        mDfpCalibration = New DfpCalibration()
        AddHandler mDfpCalibration.UpdateAlignmentGridVerticalOffset, AddressOf mDfpCalibration_UpdateAlignmentGridVerticalOffset
        AddHandler mDfpCalibration.ChangeAlignmentGridVisibility, AddressOf mDfpCalibration_ChangeAlignmentGridVisibility
        AddHandler mDfpCalibration.GainChanged, AddressOf mDfpCalibration_GainChanged
        AddHandler mDfpCalibration.ExposureChanged, AddressOf mDfpCalibration_ExposureChanged
        AddHandler mDfpCalibration.ChangeZoom, AddressOf mDfpCalibration_ChangeZoom

        AddHandler Activated, AddressOf frmCamera_Activated
        AddHandler Activated, Sub(sender As Object, e As EventArgs) InitializeGrabThread()
        AddHandler FormClosing, AddressOf frmCamera_FormClosing

        ' The Z calibration the wizard saved last, with the lateral resolution it was made at.
        Try
            Globals.Singleton.DfpZcalibration = LoadDfpZcalibration()
        Catch ex As Exception
            ' A file the loader cannot read (CorruptDfpZcalibrationException, or data it does not
            ' expect) leaves the station uncalibrated; the window still opens.
            Globals.Singleton.DfpZcalibration = Nothing
            MessageBox.Show("The saved DFP calibration cannot be used: " & ex.Message & vbLf & "Run the calibration again.", "DFP Calibration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Dim coefficients As New IO.FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement\coefficients0.akx_disp")
        If coefficients.Exists Then
            LastCalibrationDate = coefficients.LastWriteTime.ToString("yyyy.MM.dd HH:mm:ss")
            tssbCalibrateDFP.ToolTipText = "Last calibrated on" & vbLf & LastCalibrationDate
        End If
        If UserConfiguration.Singleton.LateralResolution IsNot Nothing AndAlso UserConfiguration.Singleton.LateralResolution.Value IsNot Nothing Then
            Dim lres As SizeF = UserConfiguration.Singleton.LateralResolution.Value.val_as(units.length.millimeter)
            tsslFieldOfView.Text = "Field Of View (mm): " & (lres.Width * myCameraResolution.Width).ToString("F3") & " x " & (lres.Height * myCameraResolution.Height).ToString("F3")
        Else
            tsslFieldOfView.Text = "Field Of View (mm): n/a"
        End If
        tsslNoXyCalibration.Visible = ConfigMgr.singleton.XYCalibration Is Nothing

        InitializeGrabThread()
    End Sub

    Private Function NewRegion(Name As String, Outline As AnnotationPen) As AkroRectangleAnnotation
        Dim region As New AkroRectangleAnnotation With {.Name = Name, .CanRotate = False, .CanMirror = False}
        CType(region.Data, TelrovexAnnotationData).Outline = Outline
        Return region
    End Function

    ''' <summary>
    ''' Starts a measurement on the engine: of the recipe tool's recipe in the standard mode (with
    ''' TrackParts only the parts are located, with AcquireImageModel only the part-tracking model
    ''' is grabbed), of the step under the region in the accuracy check. The projector is set up for
    ''' it first; ANALYSIS_START / ROI_ANALYZED / ANALYSIS_END then show it in a result window and
    ''' DAQ_RESULT brings the live view back.
    ''' </summary>
    Public Sub Acquire(ByVal SpecializedPartTrackingFunction As SpecializedPartTrackingFunctionValue)
        If mMode = ModeValue.CalibrateDFP Then Return
        If mMode = ModeValue.Standard AndAlso SpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.DoNothing Then
            Dim MetadataProblem As String = frmMain.MetadataCheck()
            If Not String.IsNullOrEmpty(MetadataProblem) Then
                MessageBox.Show(MetadataProblem, "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                RaiseEvent ShowMetadataSettingsWindow(Me)
                Return
            End If
        End If
        mSpecializedPartTrackingFunction = If(mMode = ModeValue.Standard, SpecializedPartTrackingFunction, SpecializedPartTrackingFunctionValue.DoNothing)

        Try
            RaiseEvent BeginAcquisition(Me, CInt(mMode))
            StatusStrip1.Enabled = False
            annvwrImageDisplay.Enabled = False
            SaveFullFieldImageToolStripMenuItem.Enabled = False
            Cursor = Cursors.WaitCursor
            If TrackedPartsLayer IsNot Nothing Then
                TrackedPartsLayer.Items.Clear()
                TrackedPartsLayer.Security.Unlock()
            End If

            Dim akxRecipe As akx_recipe
            If mMode = ModeValue.Standard Then
                If UserConfiguration.Singleton.CloseAllWindowsOnAcquire Then CloseAllSiblings()
                mRecipeTool.UpdateRecipe()
                frmCamera.SetPartTracking(myPartTrackingForm, mSpecializedPartTrackingFunction)
                akxRecipe = frmCamera.OnDemandRecipe(mRecipeTool, SurfaceGraphFooterTemplate(), mSpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.DoNothing)
            Else
                frmCamera.SetPartTracking(Nothing, SpecializedPartTrackingFunctionValue.DoNothing)
                RecipeProcessor.singleton.SaveResults = False
                akxRecipe = AccuracyCheckRecipe()
            End If
            SetupDFPFilters(akxRecipe.OnDemand, Globals.Singleton.DfpZcalibration)
            RecipeProcessor.singleton.AkxRecipe = akxRecipe
            If frmCamera.ClearRequiredMetadata() Then RaiseEvent UpdateMetadataSettingsWindow(Me)

            ' The grid is not projected over the measurement's fringes (DAQ_RESULT puts it back).
            If tsmiAlignmentGrid IsNot Nothing AndAlso tsmiAlignmentGrid.Checked Then AlignmentGridVisible(False)
            PrepareForMeasurement()
            AnalysisEngine.singleton.cmdAcquire()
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
    ''' The accuracy check measures the step between region A (upper plane) and region B (lower
    ''' plane) of a block of known height: one region spanning both, with the StepHeight gauge
    ''' rotated about B (the tilt of the block's surface taken out) and shown as an absolute value.
    ''' </summary>
    Private Function AccuracyCheckRecipe() As akx_recipe
        Dim RectA As Rectangle = frmMain.AbsoluteRectangle(calUpperPlane.Bounds)
        Dim RectB As Rectangle = frmMain.AbsoluteRectangle(calLowerPlane.Bounds)
        Dim CheckArea As New Rectangle(RectA.X, RectA.Y, RectB.Width, RectB.Bottom - RectA.Top + 1)
        Dim regionA As New NormalizedRectangleWithShape(New NormalizedRectangle(RectA, CheckArea))
        Dim regionB As New NormalizedRectangleWithShape(New NormalizedRectangle(RectB, CheckArea))
        Dim gauge As New AnalysisGaugeDefinition("StepHeight", "Measured Offset")
        gauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RegionA).set(regionA)
        gauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RegionB).set(regionB)
        gauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RotateAboutB).set(True)
        gauge.Gauge.properties.prop(GaugePropertyName.StepHeight.AbsoluteValue).set(True)

        Dim analysis As New AnalysisRecipe With {.DataUnit = units.length.create(UserConfiguration.Singleton.SurfaceUnits.ToString)}
        analysis.LocalGauges.Add(New AnalysisGaugeDefinition(gauge, True))
        analysis.SetLengthGaugePrecision(CInt(UserConfiguration.Singleton.SurfaceUnits) + 1)
        Dim tilt As New Filters.LSFRotate With {.FitRegion = regionB, .Offset = Filters.LSFRotate.OffsetValue.RegionOfInterest}
        analysis.LocalDisplacementFilters.Add(tilt)
        analysis.Children.Add(New ROI("ROI", New NormalizedRectangleWithShape(New NormalizedRectangle(CheckArea, myCameraResolution), VelmeRel.Utility.Shape.Rectangle)))
        Return New akx_recipe With {.OnDemand = analysis}
    End Function

    ''' <summary>Enters the accuracy-check mode (the step of a block of known height is measured).</summary>
    Public Sub OpenAccuracyCheck()
        AccuracyCheckModeEnabled = True
    End Sub

    ''' <summary>
    ''' Switches between the recipe's regions (standard mode) and the accuracy check's region with
    ''' its step-height planes: the recipe layer, its selection handling and its menu give way to
    ''' myRegionOfInterest and the viewer's own menu, and the camera follows that region. The
    ''' calibration wizard's mode is left only by the wizard.
    ''' </summary>
    Private Sub SetMode(NewMode As ModeValue)
        If NewMode = mMode OrElse mMode = ModeValue.CalibrateDFP Then Return
        If mMode = ModeValue.Standard Then mStandardModeTitle = Text
        mMode = NewMode
        ROISearchAreaLayer.Items.Remove(calUpperPlane)
        ROISearchAreaLayer.Items.Remove(calLowerPlane)
        If NewMode = ModeValue.Standard Then
            If Not (myPartTrackingForm IsNot Nothing AndAlso myPartTrackingForm.PartTrackingEnabled) Then ROISearchAreaLayer.Items.Remove(myRegionOfInterest)
            AddHandler mRecipeTool.RegionSelectionChanged, AddressOf mRecipeTool_RegionSelectionChanged
            annvwrImageDisplay.ContextMenuStrip = mRecipeTool.ContextMenuStrip
            Text = mStandardModeTitle
            DriverMgr.singleton.drv_camera().RegionOfInterest = mRecipeTool.Regions
        Else
            RemoveHandler mRecipeTool.RegionSelectionChanged, AddressOf mRecipeTool_RegionSelectionChanged
            If Not ROISearchAreaLayer.Items.Contains(myRegionOfInterest) Then ROISearchAreaLayer.Items.Add(myRegionOfInterest)
            ROISearchAreaLayer.Items.Add(calUpperPlane)
            ROISearchAreaLayer.Items.Add(calLowerPlane)
            PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location, myRegionOfInterest.Size))
            annvwrImageDisplay.ContextMenuStrip = ctxmnuAnnotateViewer
            Text = "Camera - Accuracy Check"
            Dim regions As New NormalizedRectangleWithShapeList(False)
            regions.Add(New NormalizedRectangleWithShape(New NormalizedRectangle(myRegionOfInterest.Bounds, myCameraResolution)))
            DriverMgr.singleton.drv_camera().RegionOfInterest = regions
            UpdateRoiPositionLabel(myRegionOfInterest)
        End If
        mRecipeTool.Visible = NewMode = ModeValue.Standard
        mRecipeTool_RegionSelectionChanged(Me, New AnnotationUI() {})
        ResetROIAppearance()
    End Sub

    ''' <summary>The region's outline in the colour of the mode.</summary>
    Private Sub ResetROIAppearance()
        CType(myRegionOfInterest.Data, TelrovexAnnotationData).Outline = If(mMode = ModeValue.AccuracyCheck, AccuracyPen, PartTrackingSearchAreaPen)
        annvwrImageDisplay.Refresh()
    End Sub

    ''' <summary>Each image of a DAQ series flashes the region; DelayTimer puts the outline back.</summary>
    Private Sub Engine_DAQ_IMAGE_Handler(ByVal e As EventImage)
        CType(myRegionOfInterest.Data, TelrovexAnnotationData).Outline = New AnnotationPen(Color.White) With {.Width = 3}
        annvwrImageDisplay.Refresh()
        DelayTimer.Stop()
        DelayTimer.Start()
    End Sub

    ''' <summary>Shows the model outline (the part-tracking model's shape and size) in the middle of the image, for the user to fit to a part.</summary>
    Private Sub ShowModelOutline(Shape As PartTracker.ShapeValue, ModelSize As Size)
        If annModelOutline IsNot Nothing Then
            ROISearchAreaLayer.Items.Remove(annModelOutline)
        Else
            AddHandler mRecipeTool.ContextMenuStrip.Opening, AddressOf ModelOutlineMenu_Opening
        End If
        annModelOutline = VelmeRel.dotAnnotateExtensions.Utility.CreateAnnotation(If(Shape = PartTracker.ShapeValue.Ellipse, VelmeRel.Utility.Shape.Ellipse, VelmeRel.Utility.Shape.Rectangle), "Model Outline", New AnnotationPen(Color.Orange) With {.Width = 2})
        annModelOutline.CanRotate = False
        annModelOutline.Size = ModelSize
        annModelOutline.Location = New PointF((myCameraResolution.Width - ModelSize.Width) / 2.0F, (myCameraResolution.Height - ModelSize.Height) / 2.0F)
        ROISearchAreaLayer.Items.Add(annModelOutline)
        annModelOutline.Selected = True
        annvwrImageDisplay.Refresh()
    End Sub

    ''' <summary>A right click on the selected model outline opens the outline's own menu instead of the recipe's.</summary>
    Private Sub ModelOutlineMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If annModelOutline IsNot Nothing AndAlso annModelOutline.Selected AndAlso ROISearchAreaLayer.Items.Contains(annModelOutline) Then
            e.Cancel = True
            ctxmnuModelOutline.Show(System.Windows.Forms.Cursor.Position)
        End If
    End Sub

    ''' <summary>The search area (myRegionOfInterest) is shown while part tracking is on.</summary>
    Private Sub myPartTrackingForm_PartTrackingEnabledChanged(sender As Object, e As EventArgs)
        Dim enabled As Boolean = myPartTrackingForm.PartTrackingEnabled
        tsslPartTracking.Text = "Part Tracking: " & If(enabled, "Enabled", "Disabled")
        If mMode = ModeValue.Standard Then
            If enabled AndAlso Not ROISearchAreaLayer.Items.Contains(myRegionOfInterest) Then ROISearchAreaLayer.Items.Add(myRegionOfInterest)
            If Not enabled Then ROISearchAreaLayer.Items.Remove(myRegionOfInterest)
            If enabled Then UpdateSearchArea()
        End If
        annvwrImageDisplay.Refresh()
    End Sub

    Partial Public Class ProjectorConfigurator

        ''' <summary>
        ''' Sends the settings held here to the projector (the camera trigger driver) and shows the
        ''' "Configuring Projector..." indicator, in the given font and colours, over ParentControl,
        ''' which stays disabled until the pattern upload that follows (StartLiveView,
        ''' PrepareForMeasurement) has completed.
        ''' </summary>
        Public Sub Update(ParentControl As Control, IndicatorFont As Font, ForeColor As Color, BackColor As Color)
            lblConfiguratingIndicator.Font = IndicatorFont
            lblConfiguratingIndicator.ForeColor = ForeColor
            lblConfiguratingIndicator.BackColor = BackColor
            lblConfiguratingIndicator.ShowProgress = False
            lblConfiguratingIndicator.Parent = ParentControl
            Dim indicatorSize As Size = lblConfiguratingIndicator.PreferredSize
            lblConfiguratingIndicator.Location = New Point(Math.Max(0, (ParentControl.ClientSize.Width - indicatorSize.Width) \ 2), Math.Max(0, (ParentControl.ClientSize.Height - indicatorSize.Height) \ 2))
            lblConfiguratingIndicator.Visible = True
            lblConfiguratingIndicator.BringToFront()
            ParentControl.Enabled = False
            If mUpdateOnlyIfModified AndAlso Not ConfigurationModified() Then Return

            Dim projector As ICameraTriggerDriver = DriverMgr.singleton().drv_camera_trigger()
            Dim settings As DriverProperties = projector.global_properties
            settings(ICameraTriggerDriver.PropertyName.VerticalLines).set(mVerticalLineCount)
            settings(ICameraTriggerDriver.PropertyName.HorizontalLines).set(mHorizontalLineCount)
            settings(ICameraTriggerDriver.PropertyName.LineWidth).set(mLineWidth)
            settings(ICameraTriggerDriver.PropertyName.PatternColor).set(mPatternColor)
            settings(ICameraTriggerDriver.PropertyName.VisibleWidth).set(mProjectionSize.Width)
            settings(ICameraTriggerDriver.PropertyName.VisibleHeight).set(mProjectionSize.Height)
            settings(ICameraTriggerDriver.PropertyName.FringeShiftDirection).set(mFringeShiftDirection)
            settings(ICameraTriggerDriver.PropertyName.FringeSteps).set(mFringeSteps)
            settings(ICameraTriggerDriver.PropertyName.FringeSteps1).set(mFringeSteps1)
            settings(ICameraTriggerDriver.PropertyName.FringeSteps2).set(mFringeSteps2)
            settings(ICameraTriggerDriver.PropertyName.FringeSteps3).set(mFringeSteps3)
            settings(ICameraTriggerDriver.PropertyName.FringeSteps4).set(mFringeSteps4)
            settings(ICameraTriggerDriver.PropertyName.FringePeriod).set(mFringePeriod)
            settings(ICameraTriggerDriver.PropertyName.FringePeriod1).set(mFringePeriod1)
            settings(ICameraTriggerDriver.PropertyName.FringePeriod2).set(mFringePeriod2)
            settings(ICameraTriggerDriver.PropertyName.FringePeriod3).set(mFringePeriod3)
            settings(ICameraTriggerDriver.PropertyName.FringePeriod4).set(mFringePeriod4)
            settings(ICameraTriggerDriver.PropertyName.FringeShape).set(mFringeShape)
            settings(ICameraTriggerDriver.PropertyName.UnwrappingMethod).set(mUnwrappingMethod)
            settings(ICameraTriggerDriver.PropertyName.ExposureTime).set(mExposureTime)
            settings(ICameraTriggerDriver.PropertyName.FeedbackRectangleX).set(mFeedbackRectangle.X)
            settings(ICameraTriggerDriver.PropertyName.FeedbackRectangleY).set(mFeedbackRectangle.Y)
            settings(ICameraTriggerDriver.PropertyName.FeedbackRectangleWidth).set(mFeedbackRectangle.Width)
            settings(ICameraTriggerDriver.PropertyName.FeedbackRectangleHeight).set(mFeedbackRectangle.Height)
            projector.custom_live_view_bitmap = mCustomLiveViewBitmap
        End Sub

    End Class

End Class
