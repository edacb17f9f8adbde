' Connects a recipe tool to the camera form's annotation viewer, and keeps the status strip, the
' camera's region of interest and the context menu in step with the tool's regions. Assigning
' RecipeTool attaches the tool to the viewer, adds a zoom target, subscribes the tool's events and
' builds the shared context menu, so it has to happen before Recipe is read or any handler can
' fire. Selection changes refresh the location, PAT and orientation labels and tag them with the
' selected group or ROI. Layout changes mark the title as modified, send the regions to the camera
' driver and reset on-demand acquisition and gauge summaries. The calibration handlers pass gain,
' exposure, zoom and alignment-grid changes on to the display.
Imports VelmeRel.Utility
Imports SurfaceMeasurement.frmCamera

Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

#Region " Events "

    Public Event ShowCameraControlWindow As ShowCameraControlWindowEventHandler
    Public Event CenterMe As CenterMeEventHandler
    Public Event RecipeAnalyzed As RecipeAnalyzedEventHandler
    Public Event ExportGaugeResultSummary As ExportGaugeResultSummaryEventHandler
    ''' <summary>
    ''' Raised after every region layout change, once the camera driver's region of interest has
    ''' been updated.
    ''' </summary>
    Public Event ResetGaugeSummary As ResetGaugeSummaryEventHandler
    Public Event LaunchThermalProfiler As LaunchThermalProfilerEventHandler
    Public Event SetProjectorToStandby As SetProjectorToStandbyEventHandler

#End Region

#Region " Class Member Variables "


    Private WithEvents DelayTimer As System.Windows.Forms.Timer
    Private WithEvents myRegionOfInterest As VelmeRel.dotAnnotateExtensions.AkroRectangleAnnotation 'Specified region of interest or test region
#End Region


#Region " Forms "
    Private WithEvents ctxmnuAnnotateViewer As System.Windows.Forms.ContextMenuStrip 'Context menu associated with the Annotate viewer

#End Region

#Region " Non Forms "

#End Region

#Region " SetZoom() "

#End Region

    ''' <summary>
    ''' Resets the counter to 1 rather than 0.
    ''' </summary>
    Public Sub ResetRecipeAcquisitionCounter()
        mRecipeAcquisitionCounter = 1
    End Sub

    ''' <summary>
    ''' The setter reads members of value straight away, so value must not be Nothing. Each
    ''' assignment adds another zoom target, another set of subscriptions and another set of menu
    ''' items.
    ''' </summary>
    Public Property RecipeTool() As VelmeRel.AtalasoftSupport.RecipeTool
        Get
            Return mRecipeTool
        End Get
        Set(ByVal value As VelmeRel.AtalasoftSupport.RecipeTool)
            mRecipeTool = value
            mRecipeTool.Viewer = annvwrImageDisplay
            ' The zoom tool lists this target alongside its others, and mRecipeTool_ZoomToRegion
            ' zooms the viewer to bounds that the tool supplies.
            mRecipeExtentsZoomTarget = New VelmeRel.AtalasoftSupport.ZoomTool.ZoomTarget("Region Extents", False, True)
            myZoomTool.TargetList.Add(mRecipeExtentsZoomTarget)
            AddHandler mRecipeTool.RegionSelectionChanged, AddressOf mRecipeTool_RegionSelectionChanged
            AddHandler mRecipeTool.RegionLayoutChanged, AddressOf mRecipeTool_RegionLayoutChanged
            AddHandler mRecipeTool.ZoomToRegion, AddressOf mRecipeTool_ZoomToRegion
            AddHandler mRecipeTool.ContextMenu_NewRecipe_Click, AddressOf mRecipeTool_ContextMenu_NewRecipe_Click
            AddHandler mRecipeTool.RecipeLoaded, AddressOf mRecipeTool_RecipeLoaded
            AddHandler mRecipeTool.RecipeSaved, AddressOf mRecipeTool_RecipeSaved
            AddHandler mRecipeTool.RecipeEditorDialogOpening, AddressOf mRecipeTool_RecipeEditorDialogOpening
            AddHandler mRecipeTool.RecipeEditorDialogClosed, AddressOf mRecipeTool_RecipeEditorDialogClosed
            AddHandler mRecipeTool.Acquire, AddressOf mRecipeTool_Acquire
            AddHandler mRecipeTool.ContextMenuStrip.Opening, AddressOf mRecipeTool_ContextMenuStrip_Opening
            mRecipeTool.Visible = True
            ' Every item is inserted at index 0, so they end up in reverse order. The top of the
            ' menu reads Acquire, separator, Standby, Alignment Grid, Crosshairs, separator, and
            ' then the recipe tool's own items.
            If tsmiAlignmentGrid IsNot Nothing Then
                mRecipeTool.ContextMenuStrip.Items.Insert(0, New ToolStripSeparator())
                mRecipeTool.ContextMenuStrip.Items.Insert(0, CrossHairsContextMenuItem)
                mRecipeTool.ContextMenuStrip.Items.Insert(0, tsmiAlignmentGrid)
            End If
            If tsmiStandby IsNot Nothing Then
                mRecipeTool.ContextMenuStrip.Items.Insert(0, tsmiStandby)
            End If
            mRecipeTool.ContextMenuStrip.Items.Insert(0, New ToolStripSeparator())
            mRecipeTool.ContextMenuStrip.Items.Insert(0, AcquireContextMenuItem)
            ' Items appended here go below the recipe tool's own items: a separator, the zoom
            ' submenu, the full-field image save and, when supported, the thermal profiler.
            mRecipeTool.ContextMenuStrip.Items.Add(New ToolStripSeparator())
            mRecipeTool.ContextMenuStrip.Items.Add(myZoomTool.ContextMenuStripItem)
            mRecipeTool.ContextMenuStrip.Items.Add(SaveFullFieldImageContextMenuItem)
            ' The thermal profiler item is created only when the analysis engine reports support
            ' for it. Otherwise the field keeps whatever value it already had.
            If VelmeRel.Engine.AnalysisEngine.singleton().supportsThermalProfiling() Then
                OpenThermalProfilerContextMenuItem = New ToolStripMenuItem("Open Thermal Profiler...", Nothing, AddressOf OpenThermalProfilerContextMenuItem_Click)
                mRecipeTool.ContextMenuStrip.Items.Add(OpenThermalProfilerContextMenuItem)
            End If
            ' The image viewer uses the same strip, so right-clicking the image shows the combined
            ' menu built above.
            annvwrImageDisplay.ContextMenuStrip = mRecipeTool.ContextMenuStrip
            mRecipeTool.IncludeTrackedPartsGroup = True
        End Set
    End Property

    ''' <summary>
    ''' Reads through mRecipeTool, so this raises a NullReferenceException if RecipeTool has not
    ''' been assigned.
    ''' </summary>
    Public ReadOnly Property Recipe() As VelmeRel.Recipe.akx_recipe
        Get
            Return mRecipeTool.Recipe
        End Get
    End Property

    ''' <summary>
    ''' The overlay label doubles as the suspended flag. Checking for it keeps the CAMERA_IMAGE
    ''' handler from being removed or added twice. A second AddHandler would run Engine_CAMERA_IMAGE
    ''' twice for each image.
    ''' </summary>
    Public Sub SuspendLiveView(ByVal state As Boolean)
        If state Then
            If Not annvwrImageDisplay.Controls.Contains(lblLiveViewSuspended) Then
                RemoveHandler VelmeRel.Engine.EventMgr.singleton().CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
                annvwrImageDisplay.Controls.Add(lblLiveViewSuspended)
            End If
        Else
            If annvwrImageDisplay.Controls.Contains(lblLiveViewSuspended) Then
                annvwrImageDisplay.Controls.Remove(lblLiveViewSuspended)
                AddHandler VelmeRel.Engine.EventMgr.singleton().CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
            End If
        End If
    End Sub

    Public ReadOnly Property ZoomTool() As VelmeRel.AtalasoftSupport.ZoomTool
        Get
            Return myZoomTool
        End Get
    End Property

    Private Sub mDfpCalibration_UpdateAlignmentGridVerticalOffset(ByVal sender As Object, ByVal Offset As Integer)
        OffsetVerticalAlignmentLines(Offset)
    End Sub

    Private Sub mDfpCalibration_ChangeAlignmentGridVisibility(ByVal sender As Object, ByVal Visible As Boolean)
        AlignmentLayer.Visible = Visible
    End Sub

    Private Sub mDfpCalibration_GainChanged(ByVal sender As Object, ByVal Percent As Single)
        Globals.Singleton().CameraControlWindow.UpdateGainDisplay(Percent)
    End Sub

    Private Sub mDfpCalibration_ExposureChanged(ByVal sender As Object, ByVal Percent As Single)
        ' Formats the exposure to one decimal place, so 42.36 shows as "Camera Exposure: 42.4%".
        tsslCameraIris.Text = "Camera Exposure: " & Percent.ToString("F1") & "%"
        Globals.Singleton().CameraControlWindow.UpdateExposureDisplay(Percent)
    End Sub

    Private Sub mDfpCalibration_ChangeZoom(ByVal sender As Object, ByVal e As DfpCalibration.ZoomValue)
        If e = DfpCalibration.ZoomValue.Zoom100 Then
            ' Zooms to 100% around the centre of the display rectangle, shifted by half a
            ' scrollbar width and half a scrollbar height.
            myZoomTool.ZoomViewer(1, New Point(CInt(annvwrImageDisplay.DisplayRectangle.Width / 2 + SystemInformation.VerticalScrollBarWidth / 2), CInt(annvwrImageDisplay.DisplayRectangle.Height / 2 + SystemInformation.HorizontalScrollBarHeight / 2)))
        Else
            ' Setting BestFitShrinkOnly and then None fits the image once and leaves that zoom
            ' fixed, so the viewer does not keep refitting.
            annvwrImageDisplay.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFitShrinkOnly
            annvwrImageDisplay.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.None
        End If
        ' The zoom factor is shown as a whole percentage, so a zoom of 0.5 reads "Zoom: 50%".
        tsslZoom.Text = "Zoom: " & CInt(annvwrImageDisplay.Zoom * 100).ToString() & "%"
    End Sub

    ''' <summary>
    ''' Detail is shown only when exactly one annotation is selected and it is not the model
    ''' outline. No selection, several selections or the outline all fall through to the "n/a" state
    ''' at the end.
    ''' </summary>
    Private Sub mRecipeTool_RegionSelectionChanged(ByVal sender As Object, ByVal SelectedAnnotations() As Atalasoft.Annotate.UI.AnnotationUI)
        Dim SelectedCount As Integer = SelectedAnnotations.Count()
        Dim Annotation As Atalasoft.Annotate.UI.AnnotationUI
        Dim PatFilter As VelmeRel.Algorithms.Filters.PhaseAmplitudeThresholdFilter
        Dim PatThreshold As Single

        If SelectedCount = 1 Then
            Annotation = SelectedAnnotations(0)
            If Annotation IsNot annModelOutline Then
                tsslROI.Enabled = True
                tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString() & ", " & CInt(Annotation.Location.Y).ToString() & "  Size: " & CInt(Annotation.Size.Width).ToString() & " x " & CInt(Annotation.Size.Height).ToString()
                If Annotation.Rotation <> 0 Then
                    tsslROI.Text = tsslROI.Text & ", Angle: " & Annotation.Rotation.ToString()
                End If
                ' The name is compared case-insensitively. A search area maps to the recipe's
                ' "Tracked Parts" group, and any other annotation is looked up as an ROI by its
                ' full name.
                If Annotation.Name.ToLower() = "search area" Then
                    Dim TrackedGroup As VelmeRel.Recipe.Group = mRecipeTool.Recipe.OnDemand.GroupFromFullNameWithinRecipe("Tracked Parts")
                    ' FirstOrDefault returns Nothing when the group has no filter by that name.
                    ' PatThreshold then keeps its default of 0 and the label reads "PAT: 0.0".
                    PatFilter = CType(TrackedGroup.LocalDisplacementFilters.Where(Function(x) x.name = "PhaseAmplitudeThresholdFilter").FirstOrDefault(), VelmeRel.Algorithms.Filters.PhaseAmplitudeThresholdFilter)
                    ' The tags hold the selected group or ROI, so the target stays reachable from
                    ' the status labels. They are cleared again whenever the selection no longer
                    ' qualifies.
                    tsslPhaseAmplitudeThreshold.Tag = TrackedGroup
                    tsslOrientation.Tag = TrackedGroup
                    tsslOrientation.Text = "Orientation - Pin 1 Loc: " & TrackedGroup.EffectivePin1Location.ToString().FromCamelCase() & ",  Measured Side: " & TrackedGroup.EffectiveMeasuredSide.ToString() & ",  Interface Loc: " & TrackedGroup.EffectiveInterfaceLocation.ToString()
                Else
                    Dim SelectedRoi As VelmeRel.Recipe.ROI = mRecipeTool.Recipe.OnDemand.RoiFromFullNameWithinRecipe(Annotation.Name)
                    PatFilter = CType(SelectedRoi.LocalDisplacementFilters.Where(Function(x) x.name = "PhaseAmplitudeThresholdFilter").FirstOrDefault(), VelmeRel.Algorithms.Filters.PhaseAmplitudeThresholdFilter)
                    tsslPhaseAmplitudeThreshold.Tag = SelectedRoi
                    tsslOrientation.Tag = SelectedRoi
                    tsslOrientation.Text = "Orientation - Pin 1 Loc: " & SelectedRoi.EffectivePin1Location.ToString().FromCamelCase() & ",  Measured Side: " & SelectedRoi.EffectiveMeasuredSide.ToString() & ",  Interface Loc: " & SelectedRoi.EffectiveInterfaceLocation.ToString()
                End If
                If PatFilter IsNot Nothing Then
                    ' The filter's threshold is scaled by mMaxAmplitude. A threshold of 0.25 with
                    ' a maximum of 4000 displays as "PAT: 1000.0".
                    PatThreshold = PatFilter.Threshold * mMaxAmplitude
                End If
                tsslPhaseAmplitudeThreshold.Enabled = True
                tsslPhaseAmplitudeThreshold.Text = "PAT: " & PatThreshold.ToString("F1")
                tsslOrientation.Enabled = True
                ' Leaving here skips the reset block below, which covers every case that does not
                ' qualify.
                Exit Sub
            End If
        End If

        tsslROI.Enabled = False
        tsslROI.Text = "Layout: n/a"
        tsslPhaseAmplitudeThreshold.Enabled = False
        tsslPhaseAmplitudeThreshold.Text = "PAT: n/a"
        tsslPhaseAmplitudeThreshold.Tag = Nothing
        tsslOrientation.Enabled = False
        tsslOrientation.Tag = Nothing
        tsslOrientation.Text = "Orientation - n/a"
    End Sub

    Public Sub mRecipeTool_RegionLayoutChanged(ByVal sender As Object, ByVal SelectedAnnotations() As Atalasoft.Annotate.UI.AnnotationUI)
        ' The asterisk is added only when the title contains a slash and does not already end with
        ' one, so repeated edits leave a single marker.
        If Text.Contains("/") AndAlso Not Text.EndsWith("*") Then
            Text = Text & "*"
        End If

        Dim Annotation As Atalasoft.Annotate.UI.AnnotationUI
        ' Unlike the selection handler, this one accepts Nothing. It then leaves the ROI label as
        ' it was.
        If SelectedAnnotations IsNot Nothing AndAlso SelectedAnnotations.Count() = 1 Then
            Annotation = SelectedAnnotations(0)
            tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString() & ", " & CInt(Annotation.Location.Y).ToString() & "  Size: " & CInt(Annotation.Size.Width).ToString() & " x " & CInt(Annotation.Size.Height).ToString()
            If Annotation.Rotation <> 0 Then
                tsslROI.Text = tsslROI.Text & ", Angle: " & Annotation.Rotation.ToString()
            End If
        End If

        ' Every layout change sends the tool's current regions to the camera driver, restarts
        ' on-demand acquisition indexing and asks listeners to reset the gauge summary.
        VelmeRel.Engine.DriverMgr.singleton().drv_camera().RegionOfInterest = mRecipeTool.Regions
        VelmeRel.Engine.RecipeProcessor.singleton().ResetOnDemandAcqIndex()
        RaiseEvent ResetGaugeSummary(Me)
    End Sub

    Public Sub mRecipeTool_ZoomToRegion(ByVal sender As Object, ByVal Bounds As Rectangle)
        myZoomTool.ZoomToRectangle(Bounds)
    End Sub

    Private Sub mRecipeTool_ContextMenu_NewRecipe_Click(ByVal sender As Object)
        ' Replaces the current recipe with the one returned by frmMain.DefaultRecipe().
        mRecipeTool.LoadRecipe(frmMain.DefaultRecipe(), True)
    End Sub

End Class
