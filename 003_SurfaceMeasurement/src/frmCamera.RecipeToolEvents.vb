' Handles events from the recipe tool (mRecipeTool) and the analysis engine for the camera form.
' Selection and layout events fill the ROI, PAT and orientation status labels. Recipe load, save
' and editor events rebuild the window title and push regions and exposure settings to the camera.
' The title has the form "Camera / filename", and a trailing "*" marks unsaved edits: a layout
' change adds it, while saving or closing the editor rebuilds the title without it unless the tool
' is Dirty. Keyboard nudges and context menus reuse the same label, plane and acquire routines,
' and SubscribeToEngineEvents wires EventMgr events to handlers that marshal onto the UI thread.
Imports System.ComponentModel
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Filters
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports frmCameraControl = VelmeRel.Controls.VB.frmCameraControl
Imports dotAnnotateExtensions = VelmeRel.dotAnnotateExtensions.Utility

Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

    'Events


    'Events implemented in this module
    Private Sub mRecipeTool_RegionSelectionChanged(sender As Object, SelectedAnnotations() As AnnotationUI)
        ' Labels are filled only when exactly one annotation is selected and it is not the model
        ' outline; an empty selection, several annotations or the outline falls through to the
        ' "n/a" reset at the end.
        Dim NumAnnotationsSelected As Integer = SelectedAnnotations.Length
        If NumAnnotationsSelected = 1 Then
            Dim SelectedAnnotation As AnnotationUI = SelectedAnnotations(0)
            If Not SelectedAnnotation Is annModelOutline Then
                tsslROI.Enabled = True
                ' CInt rounds to the nearest integer, so a width of 120.6 shows as 121.
                tsslROI.Text = "Location: " & CInt(SelectedAnnotation.Location.X).ToString & ", " & CInt(SelectedAnnotation.Location.Y).ToString & "  Size: " & CInt(SelectedAnnotation.Size.Width).ToString & " x " & CInt(SelectedAnnotation.Size.Height).ToString
                If SelectedAnnotation.Rotation <> 0 Then
                    tsslROI.Text += ", Angle: " & SelectedAnnotation.Rotation.ToString
                End If


                Dim PhaseFilters As List(Of IFilter)
                Dim PATFilter As PhaseAmplitudeThresholdFilter
                ' The "search area" annotation is matched case-insensitively and has no ROI of its
                ' own, so its filters and orientation come from the "Tracked Parts" group; any
                ' other annotation is looked up as an ROI by its name.
                If SelectedAnnotation.Name.ToLower() = "search area" Then
                    Dim grp As Group = mRecipeTool.Recipe.OnDemand.GroupFromFullNameWithinRecipe("Tracked Parts")
                    PhaseFilters = grp.LocalPhaseFilters
                    ' This takes the first filter named "PhaseAmplitudeThresholdFilter", or
                    ' Nothing when the list has none.
                    PATFilter = PhaseFilters.Where(Function(x) x.name = "PhaseAmplitudeThresholdFilter").FirstOrDefault
                    ' The labels' Tag holds the group whose values they display; the reset path
                    ' clears it to Nothing.
                    tsslPhaseAmplitudeThreshold.Tag = grp
                    tsslOrientation.Tag = grp
                    tsslOrientation.Text = "Orientation - Pin 1 Loc: " & grp.EffectivePin1Location.ToString.FromCamelCase & ", " & " Measured Side: " & grp.EffectiveMeasuredSide.ToString() & ", " & " Interface Loc: " & grp.EffectiveInterfaceLocation.ToString()
                Else
                    Dim RecipeRegion As ROI = mRecipeTool.Recipe.OnDemand.RoiFromFullNameWithinRecipe(SelectedAnnotation.Name)
                    PhaseFilters = RecipeRegion.LocalPhaseFilters
                    PATFilter = PhaseFilters.Where(Function(x) x.name = "PhaseAmplitudeThresholdFilter").FirstOrDefault
                    ' The labels' Tag holds the ROI whose values they display, mirroring the group
                    ' case above.
                    tsslPhaseAmplitudeThreshold.Tag = RecipeRegion
                    tsslOrientation.Tag = RecipeRegion
                    tsslOrientation.Text = "Orientation - Pin 1 Loc: " & RecipeRegion.EffectivePin1Location.ToString.FromCamelCase & ", " & " Measured Side: " & RecipeRegion.EffectiveMeasuredSide.ToString() & ", " & " Interface Loc: " & RecipeRegion.EffectiveInterfaceLocation.ToString()

                End If
                ' The value stays 0 when there is no PAT filter. Otherwise the filter's Threshold
                ' is scaled by mMaxAmplitude, e.g. 0.25 × 4000 = 1000, which shows as "PAT:
                ' 1000.0".
                Dim PhaseAmplitudeThreshold As Single
                If PATFilter IsNot Nothing Then
                    PhaseAmplitudeThreshold = PATFilter.Threshold * mMaxAmplitude
                End If
                tsslPhaseAmplitudeThreshold.Enabled = True
                tsslPhaseAmplitudeThreshold.Text = "PAT: " & PhaseAmplitudeThreshold.ToString("F1")
                tsslOrientation.Enabled = True

                ' Returning here skips the reset below, which would otherwise disable the labels
                ' that were just filled.
                Return
            End If

        End If

        ' Any selection other than a single non-outline annotation ends here, and all three labels
        ' return to their disabled "n/a" state.
        tsslROI.Enabled = False
        tsslROI.Text = "Layout: n/a"
        tsslPhaseAmplitudeThreshold.Enabled = False
        tsslPhaseAmplitudeThreshold.Text = "PAT: n/a"
        tsslPhaseAmplitudeThreshold.Tag = Nothing
        tsslOrientation.Enabled = False
        tsslOrientation.Tag = Nothing
        tsslOrientation.Text = "Orientation - n/a"
    End Sub

    Public Sub mRecipeTool_RegionLayoutChanged(sender As Object, SelectedAnnotations() As AnnotationUI)
        ' Only a title with a file name contains "/", so an unnamed recipe gets no "*". The
        ' EndsWith check keeps the "*" from being added twice.
        If Me.Text.Contains("/") AndAlso Not Me.Text.EndsWith("*") Then
            Me.Text += "*"
        End If
        ' Only the ROI label is refreshed here; the PAT and orientation labels keep the values set
        ' by the selection handler.
        If SelectedAnnotations IsNot Nothing AndAlso SelectedAnnotations.Count = 1 Then
            Dim Annotation As AnnotationUI = SelectedAnnotations(0)
            tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString & ", " & CInt(Annotation.Location.Y).ToString & "  Size: " & CInt(Annotation.Size.Width).ToString & " x " & CInt(Annotation.Size.Height).ToString
            If Annotation.Rotation <> 0 Then
                tsslROI.Text += ", Angle: " & Annotation.Rotation.ToString
            End If
        End If
        ' After any layout change, the camera's region of interest is reloaded from the tool's
        ' regions, the on-demand acquisition index is reset and listeners are told to reset the
        ' gauge summary.
        DriverMgr.singleton.drv_camera().RegionOfInterest = mRecipeTool.Regions()
        RecipeProcessor.singleton.ResetOnDemandAcqIndex()
        RaiseEvent ResetGaugeSummary(Me)
    End Sub

    Public Sub mRecipeTool_ZoomToRegion(sender As Object, Bounds As Rectangle)
        myZoomTool.ZoomToRectangle(Bounds)
    End Sub

    Private Sub mRecipeTool_ContextMenu_NewRecipe_Click(sender As Object)
        mRecipeTool.LoadRecipe(frmMain.DefaultRecipe, True)
    End Sub

    Public Sub mRecipeTool_RecipeLoaded(sender As Object, Recipe As akx_recipe)
        ' A recipe with no source file, such as a new default recipe, gets the plain "Camera"
        ' title.
        If String.IsNullOrWhiteSpace(Recipe.SourceFilename) Then
            Me.Text = "Camera"
        Else
            Me.Text = "Camera / " & IO.Path.GetFileName(Recipe.SourceFilename)
        End If
        DriverMgr.singleton.drv_camera().RegionOfInterest = mRecipeTool.Regions()
        ' Part-tracking settings are stored in the recipe as bytes and are applied only when the
        ' recipe has them and the tracking form exists.
        If Recipe.akx_track IsNot Nothing AndAlso myPartTrackingForm IsNot Nothing Then
            myPartTrackingForm.LoadSettingsFromByte(Recipe.akx_track)
        End If
        ' Exposure is applied only when the recipe has exposure text. If parsing fails, a warning
        ' is shown and the handler returns, but the title, regions and tracking settings set above
        ' are kept.
        If Not String.IsNullOrWhiteSpace(Recipe.ExposureTime) Then
            Dim exp As List(Of Single)
            Try
                exp = frmCameraControl.GetRecipeExposureTime(Recipe)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Load Recipe Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            ' Two values mean dual exposure: each is divided by BrightnessParameter_ScaleFactor,
            ' e.g. 2000 and 500 with a factor of 100 give 20 and 5, and the primary Exposure takes
            ' the first. If the window does not support dual exposure, this branch applies
            ' nothing.
            If exp.Count = 2 Then
                If Globals.Singleton.CameraControlWindow.DualExposureSupported Then
                    Globals.Singleton.CameraControlWindow.DualExposureEnabled = True
                    Globals.Singleton.CameraControlWindow.DualExposure_Exp1 = exp(0) / frmCameraControl.BrightnessParameter_ScaleFactor
                    Globals.Singleton.CameraControlWindow.DualExposure_Exp2 = exp(1) / frmCameraControl.BrightnessParameter_ScaleFactor
                    Globals.Singleton.CameraControlWindow.Exposure = exp(0) / frmCameraControl.BrightnessParameter_ScaleFactor

                End If
            Else
                ' Any other count is treated as a single exposure taken from the first value, and
                ' dual exposure is turned off where it is supported.
                If Globals.Singleton.CameraControlWindow.DualExposureSupported Then
                    Globals.Singleton.CameraControlWindow.DualExposureEnabled = False
                End If
                Globals.Singleton.CameraControlWindow.Exposure = exp(0) / frmCameraControl.BrightnessParameter_ScaleFactor
            End If
        End If

    End Sub
    Public Sub mRecipeTool_RecipeSaved(sender As Object, Recipe As akx_recipe)
        ' A saved recipe has a file name, so the title is rebuilt with it and without the unsaved
        ' "*".
        Me.Text = "Camera / " & IO.Path.GetFileName(Recipe.SourceFilename)
    End Sub
    Public Sub mRecipeTool_RecipeEditorDialogOpening(sender As Object, Recipe As akx_recipe, Dialog As VelmeRel.AtalasoftSupport.RecipeTool.EditRecipeDialogBase)
    End Sub
    Public Sub mRecipeTool_RecipeEditorDialogClosed(sender As Object, Recipe As akx_recipe)
        ' After editing, the title is rebuilt from the file name, and the "*" is restored when the
        ' tool reports Dirty.
        If Not String.IsNullOrWhiteSpace(mRecipeTool.Recipe.SourceFilename) Then
            Me.Text = "Camera / " & IO.Path.GetFileName(Recipe.SourceFilename)
            If mRecipeTool.Dirty Then
                Me.Text += "*"
            End If
        Else
            Me.Text = "Camera"
        End If
    End Sub
    Private Sub mRecipeTool_ContextMenuStrip_Opening(sender As Object, e As CancelEventArgs)
        ' With part tracking on, Acquire is always enabled. Otherwise at least one ROI must exist
        ' among the OnDemand descendants, and the exact type test means subclasses of ROI are not
        ' counted.
        If myPartTrackingForm IsNot Nothing AndAlso myPartTrackingForm.PartTrackingEnabled Then
            AcquireContextMenuItem.Enabled = True
            AcquireContextMenuItem.ToolTipText = String.Empty
        Else
            If mRecipeTool.Recipe.OnDemand.Descendants.Where(Function(x) x.GetType Is GetType(ROI)).Count = 0 Then
                AcquireContextMenuItem.Enabled = False
                AcquireContextMenuItem.ToolTipText = "There are no regions defined."
            Else
                AcquireContextMenuItem.Enabled = True
                AcquireContextMenuItem.ToolTipText = String.Empty
            End If
        End If
        ' When there is no tracking form, tsmiTrackParts keeps its current Enabled state.
        If myPartTrackingForm IsNot Nothing Then
            tsmiTrackParts.Enabled = myPartTrackingForm.PartTrackingEnabled
        End If
    End Sub

    Private Sub mRecipeTool_Acquire(sender As Object)
        ' ISM equipment, or ISM simulation, takes the ISM path with frmMain.IsmAcquisitionIndex;
        ' all other equipment uses the standard Acquire without a special tracking function.
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.ISM Or Globals.Singleton.SimulateISM Then
            IsmAcquire(frmMain.IsmAcquisitionIndex)
            Return
        End If
        Acquire(SpecializedPartTrackingFunctionValue.DoNothing)
    End Sub


    Public ReadOnly Property Mode As ModeValue
        Get
            Return mMode
        End Get
    End Property
    ''' <summary>
    ''' Setting this to False always selects Standard mode, not whatever mode was active before.
    ''' </summary>
    Public Property AccuracyCheckModeEnabled As Boolean
        Get
            Return mMode = ModeValue.AccuracyCheck
        End Get
        Set(value As Boolean)
            SetMode(If(value, ModeValue.AccuracyCheck, ModeValue.Standard))
        End Set
    End Property

    ''' <summary>
    ''' NudgeAnnotation decides whether the key moves the selected annotations. Returning True marks
    ''' the key as handled, so the form does no further dialog-key processing such as focus
    ''' navigation.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean

        ' Replace the annotations list with the actual selected one.
        Dim SelectedAnnotations() As AnnotationUI
        SelectedAnnotations = annvwrImageDisplay.Annotations.SelectedAnnotations

        ' With nothing selected, the key gets default dialog-key handling.
        If SelectedAnnotations Is Nothing OrElse SelectedAnnotations.Length = 0 Then
            Return MyBase.ProcessDialogKey(keyData)
        End If

        Dim RoiMoved As Boolean = dotAnnotateExtensions.NudgeAnnotation(SelectedAnnotations.ToList, keyData)
        ' A multi-selection can still be nudged, but the ROI label, planes and search area are
        ' updated only when a single annotation moved.
        If RoiMoved And SelectedAnnotations.Length = 1 Then
            UpdateRoiPositionLabel(SelectedAnnotations(0))
            Select Case mMode
                Case ModeValue.AccuracyCheck, ModeValue.CalibrateFringeValue
                    ' In accuracy-check and fringe-value calibration modes, the step-height planes
                    ' follow the bounds of myRegionOfInterest.
                    PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location, myRegionOfInterest.Size))
            End Select
            'This code uses the image only and as such it works perfectly well in demo mode too.
            If myPartTrackingForm IsNot Nothing AndAlso myPartTrackingForm.PartTrackingEnabled Then
                UpdateSearchArea()
            End If
        End If
        ' When nothing moved, False is returned without calling the base handler.
        Return RoiMoved
    End Function

    Private Sub UpdateGratingStatusInfo()
        If myGrating IsNot Nothing Then
            ' The line frequency is shown in lpi, and the tooltip converts fringe height and
            ' fringe value to mils.
            Dim grating_per_inch As String = myGrating.LineFrequency.val & " lpi"
            tssbGrating.Text = "Grating: " & grating_per_inch
            tssbGrating.ToolTipText = "S/N: " & myGrating.SerialNumber & _
                                      ",  DAQ Fringe Height: " & myGrating.FringeHeight.val_as(units.length.mil()) & " mils" & _
                                      ",  Fringe Value: " & myGrating.FringeValue.val_as(units.length.mil()) & " mils"
        Else
            'redundant information ("Grating: n/a" in the dropdown) ... 
            tssbGrating.Text = "Grating: n/a"
            tssbGrating.ToolTipText = String.Empty
        End If
    End Sub

    Private Sub ctxmnuAnnotateViewer_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctxmnuAnnotateViewer.Opening
        If mMode = ModeValue.None Then
            'This code assume the flag to make the context menu appear when mMode is None has 
            'been set on the Annotations Viewer, so if it gets here then it should always be 
            'in an "active" mode and thus an error. The popup can still be coerced in the 
            'None state via another means.
            Throw New Exception("Unexpected Error.")
        End If

        ' "Square ROI bounds" is shown only while myRegionOfInterest is the active annotation, and
        ' enabled only when its width and height differ.
        Dim ROIIsActive As Boolean = annvwrImageDisplay.Annotations.ActiveAnnotation Is myRegionOfInterest
        tsmiSquareROIBounds.Visible = ROIIsActive
        tsmiSquareROIBounds.Enabled = myRegionOfInterest.Size.Width() <> myRegionOfInterest.Size.Height()

    End Sub

    Private Sub OpenThermalProfilerContextMenuItem_Click(sender As System.Object, e As System.EventArgs)
        RaiseEvent LaunchThermalProfiler(Me)
    End Sub

    Private Sub AcquireContextMenuItem_Click(sender As Object, e As EventArgs)
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.ISM Or Globals.Singleton.SimulateISM Then
            IsmAcquire(frmMain.IsmAcquisitionIndex)
            Return
        End If
        Acquire(SpecializedPartTrackingFunctionValue.DoNothing)
    End Sub

    Private Sub SaveFullFieldImageContextMenuItem_Click(sender As Object, e As EventArgs)
        LaunchSaveFullFieldImageDialog()
    End Sub

    Private Sub tsmiAcquire_Click(sender As Object, e As EventArgs)
        Acquire(SpecializedPartTrackingFunctionValue.DoNothing)
    End Sub

    Private Sub tsmiSquareBounds_Click(sender As Object, e As EventArgs)
        SquareROIBounds()
    End Sub

    Private Sub SubscribeToEngineEvents()
        ' AddHandler adds a subscription and does not replace one, so each call to this method
        ' adds another handler for every event.
        AddHandler EventMgr.singleton.ANALYSIS_START, AddressOf Me.Engine_ANALYSIS_START
        AddHandler EventMgr.singleton.ROI_ANALYZED, AddressOf Me.Engine_ROI_ANALYZED
        AddHandler EventMgr.singleton.ANALYSIS_END, AddressOf Me.Engine_ANALYSIS_END
        AddHandler EventMgr.singleton.SAVE_COMPLETE, AddressOf Me.Engine_SAVE_COMPLETE
        AddHandler EventMgr.singleton.CAMERA_IMAGE, AddressOf Me.Engine_CAMERA_IMAGE
        AddHandler EventMgr.singleton.CAMERA_LIVE_ON, AddressOf Me.Engine_CAMERA_LIVE_ON
        AddHandler EventMgr.singleton.DAQ_IMAGE, AddressOf Me.Engine_DAQ_IMAGE
        AddHandler EventMgr.singleton.DAQ_RESULT, AddressOf Me.Engine_DAQ_RESULT
        AddHandler EventMgr.singleton.DAQ_START, AddressOf Me.Engine_DAQ_START
        AddHandler EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Me.Engine_ENGINE_STATE_CHANGED
        AddHandler EventMgr.singleton.FAILURE, AddressOf Me.Engine_FAILURE
        AddHandler EventMgr.singleton.FH_CAL_CANCELED, AddressOf Me.Engine_FH_CAL_CANCELED
        AddHandler EventMgr.singleton.FH_CAL_COMPLETE, AddressOf Me.Engine_FH_CAL_COMPLETE
        AddHandler EventMgr.singleton.FH_CAL_ERROR, AddressOf Me.Engine_FH_CAL_ERROR
        AddHandler EventMgr.singleton.FH_CAL_STATUS, AddressOf Me.Engine_FH_CAL_STATUS
        AddHandler EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf Me.ThermalProfiler_STATE_CHANGED
    End Sub

    Private Sub Engine_ANALYSIS_START(e As EventResult)
        ' The event is ignored for profile acquisitions (an index above -1), during DAQ
        ' fringe-height calibration and during pre-profile tracking.
        If e.ProfileAcqIndex > -1 Or mMode = ModeValue.CalibrateDAQFringeHeight OrElse Globals.Singleton.PreProfileTrack Then
            Return
        End If
        ' A hidden form ignores the event. Otherwise Invoke runs the handler on the form's UI
        ' thread and waits until it finishes.
        If Visible = True Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.ANALYSIS_START_delegate(AddressOf Me.Engine_ANALYSIS_START_Handler), args)
        End If
    End Sub
End Class
