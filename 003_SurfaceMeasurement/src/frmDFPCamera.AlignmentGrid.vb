' Handles the camera form's recipe events, builds the pink alignment-line overlay, lets arrow keys
' nudge selected annotations, and switches the camera trigger board between live view and
' measurement. Recipe loads update the title, hand the recipe's regions to the camera driver,
' restore part-tracking settings and apply one or two exposures to the camera control window.
' StartLiveView and PrepareForMeasurement both pause the camera, end live view and prepare the
' trigger board. They poll until any pattern upload finishes, then reset the shared
' ProjectorConfigurator indicator. Engine and projector events are passed through Me.Invoke to the
' form's thread, but only while the form is visible. Their handlers drive that same indicator's
' progress bar.
Option Strict On

Imports VelmeRel
Imports VelmeRel.Controls.VB
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports System.Drawing.Imaging
Imports System.Security
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate
Imports System.Math
Imports System.ComponentModel
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms
Imports System.IO
Imports VelmeRel.PortIO
Imports VelmeRel.Utility.VB
Imports VelmeRel.MotionSystems

Partial Public Class frmDFPCamera
    Inherits Form

    ''' <summary>
    ''' Read-only; the mode changes through SetMode, which the AccuracyCheckModeEnabled setter
    ''' calls.
    ''' </summary>
    Public ReadOnly Property Mode() As ModeValue
        Get
            Return mMode
        End Get
    End Property

    ''' <summary>
    ''' True only in AccuracyCheck mode; setting False always switches to Standard, so any other
    ''' previous mode such as CalibrateDFP is not restored.
    ''' </summary>
    Public Property AccuracyCheckModeEnabled As Boolean
        Get
            Return mMode = ModeValue.AccuracyCheck
        End Get
        Set(value As Boolean)
            SetMode(If(value, ModeValue.AccuracyCheck, ModeValue.Standard))
        End Set
    End Property

    Public Sub mRecipeTool_RecipeLoaded(sender As Object, Recipe As akx_recipe)
        If String.IsNullOrWhiteSpace(Recipe.SourceFilename) Then
            Me.Text = "Camera"
        Else
            Me.Text = "Camera / " + Path.GetFileName(Recipe.SourceFilename)
        End If
        ' The recipe tool's regions become the camera driver's region of interest, so the camera
        ' follows whatever recipe was just loaded.
        DriverMgr.singleton().drv_camera().RegionOfInterest = mRecipeTool.Regions

        ' Tracking settings are restored only when the recipe carries tracking data and a tracking
        ' form exists; otherwise the form's current tracking state is kept.
        If Recipe.akx_track IsNot Nothing AndAlso myPartTrackingForm IsNot Nothing Then
            myPartTrackingForm.LoadSettingsFromByte(Recipe.akx_track)
        End If

        ' A recipe with no exposure text leaves the camera's exposure unchanged.
        If Not String.IsNullOrWhiteSpace(Recipe.ExposureTime) Then
            Dim exposures As List(Of Single)
            ' On a parse failure the warning is shown and the handler exits, but the title and
            ' regions set above stay applied.
            Try
                exposures = frmCameraControl.GetRecipeExposureTime(Recipe)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Load Recipe Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try

            ' Exactly two exposures select dual exposure; if the camera does not support it,
            ' nothing in this branch runs and no exposure is written at all.
            If exposures.Count = 2 Then
                'Setup dual exposure
                If Globals.Singleton.CameraControlWindow.DualExposureSupported Then

                    'In the recipe, each ROI is given an exposure...and in the optimum recipe, one is labeled the shorter exposure and
                    'the other the longer exposure.  In the camera, the dual exposures are expressed as exposure 1 and exposure 2
                    Globals.Singleton.CameraControlWindow.DualExposureEnabled = True
                    ' Recipe values are divided by the scale factor to get camera units, e.g. a
                    ' factor of 10 turns recipe values 50 and 200 into 5 and 20.
                    Globals.Singleton.CameraControlWindow.DualExposure_Exp1 = exposures(0) / frmCameraControl.BrightnessParameter_ScaleFactor
                    Globals.Singleton.CameraControlWindow.DualExposure_Exp2 = exposures(1) / frmCameraControl.BrightnessParameter_ScaleFactor

                    ' The single Exposure value is also set, to the first of the two exposures.
                    Globals.Singleton.CameraControlWindow.Exposure = exposures(0) / frmCameraControl.BrightnessParameter_ScaleFactor
                End If
            Else
                ' Any count other than two, including more than two, takes the single-exposure
                ' path using only the first value and turns dual exposure off where supported.
                If Globals.Singleton.CameraControlWindow.DualExposureSupported Then
                    Globals.Singleton.CameraControlWindow.DualExposureEnabled = False
                End If
                Globals.Singleton.CameraControlWindow.Exposure = exposures(0) / frmCameraControl.BrightnessParameter_ScaleFactor

            End If
        End If
    End Sub
    Public Sub mRecipeTool_RecipeSaved(sender As Object, Recipe As akx_recipe)
        ' After a save the title shows the file name with no trailing asterisk.
        Me.Text = "Camera / " + Path.GetFileName(Recipe.SourceFilename)
    End Sub
    Public Sub mRecipeTool_RecipeEditorDialogOpening(sender As Object, Recipe As akx_recipe, Dialog As AtalasoftSupport.RecipeTool.EditRecipeDialogBase)
    End Sub
    Public Sub mRecipeTool_RecipeEditorDialogClosed(sender As Object, Recipe As akx_recipe)
        ' Emptiness is tested on the tool's current recipe, while the displayed name comes from
        ' the Recipe argument; an asterisk marks unsaved edits.
        If Not String.IsNullOrWhiteSpace(mRecipeTool.Recipe.SourceFilename) Then
            Me.Text = "Camera / " + Path.GetFileName(Recipe.SourceFilename)

            If mRecipeTool.Dirty Then
                Me.Text += "*"
            End If
        Else
            Me.Text = "Camera"
        End If

    End Sub

    Private Sub mRecipeTool_ContextMenuStrip_Opening(sender As Object, e As CancelEventArgs)

        ' With part tracking on, Acquire is always enabled; otherwise it needs at least one ROI
        ' somewhere under the OnDemand tree.
        If Not myPartTrackingForm Is Nothing AndAlso myPartTrackingForm.PartTrackingEnabled Then
            AcquireContextMenuItem.Enabled = True
            AcquireContextMenuItem.ToolTipText = String.Empty
        Else
            ' The exact type test means subclasses of ROI are not counted.
            Dim rois = mRecipeTool.Recipe.OnDemand.Descendants.Where(Function(x) x.GetType() Is GetType(ROI))
            If rois.Count = 0 Then
                AcquireContextMenuItem.Enabled = False
                AcquireContextMenuItem.ToolTipText = "There are no regions defined."
            Else
                AcquireContextMenuItem.Enabled = True
                AcquireContextMenuItem.ToolTipText = String.Empty
            End If

        End If

        ' With no tracking form, the Track Parts item keeps whatever enabled state it already had.
        If Not myPartTrackingForm Is Nothing Then
            tsmiTrackParts.Enabled = myPartTrackingForm.PartTrackingEnabled
        End If


    End Sub
    Private Sub mRecipeTool_Acquire(sender As Object)
        Acquire(SpecializedPartTrackingFunctionValue.DoNothing)
    End Sub

    Public Sub OffsetVerticalAlignmentLines(Offset As Integer)
        ' Counts are read from the existing line names before ConfigureAlignmentLines clears the
        ' layer; the same counts are rebuilt, and only vertical lines take the offset.
        Dim VerticalLineCount As Integer = (From annot In AlignmentLayer.Items.Cast(Of AnnotationUI)
                                            Where annot.GetType Is GetType(LineAnnotation) AndAlso annot.UserName.StartsWith("V")).Count

        Dim HorizontalLineCount As Integer = (From annot In AlignmentLayer.Items.Cast(Of AnnotationUI)
                                              Where annot.GetType Is GetType(LineAnnotation) AndAlso annot.UserName.StartsWith("H")).Count

        If VerticalLineCount = 0 And HorizontalLineCount = 0 Then
            Throw New Exception("There are no Alignment Lines to offset.")
        End If

        ConfigureAlignmentLines(VerticalLineCount, HorizontalLineCount, Offset)
    End Sub

    Public Sub ConfigureAlignmentLines(ByVal VerticalLineCount As Integer, ByVal HorizontalLineCount As Integer)
        ConfigureAlignmentLines(VerticalLineCount, HorizontalLineCount, 0)
    End Sub

    ''' <summary>
    ''' Validation: at least one count must be nonzero and each nonzero count must be odd, so a
    ''' centre line exists; a negative count passes the checks but draws no lines.
    ''' </summary>
    Public Sub ConfigureAlignmentLines(ByVal VerticalLineCount As Integer, ByVal HorizontalLineCount As Integer, ByVal xOffset As Integer)
        'Configure alignment lines based on s,5:5:5,5 naming scheme
        If VerticalLineCount = 0 And HorizontalLineCount = 0 Then
            Throw New Exception("VerticalLineCount and HorizontalLineCount cannot both be zero.")
        ElseIf VerticalLineCount > 0 AndAlso VerticalLineCount Mod 2 = 0 Then
            Throw New Exception("VerticalLineCount must be odd.")
        ElseIf HorizontalLineCount > 0 AndAlso HorizontalLineCount Mod 2 = 0 Then
            Throw New Exception("HorizontalLineCount must be odd.")
        End If


        ' Every item on the alignment layer is removed, not only earlier lines, before the new set
        ' is added.
        AlignmentLayer.Items.Clear()

        'Make a more "true" pink color
        mAlignmentLineColor = Drawing.Color.FromArgb(255, 0, 208)
        Dim WidthPt As Integer = 7

        Dim x As Integer
        If VerticalLineCount > 0 Then
            For i As Integer = 0 To VerticalLineCount - 1
                Dim NewLine As New LineAnnotation
                NewLine.Outline = New AnnotationPen(mAlignmentLineColor)
                NewLine.Outline.Width = WidthPt

                ' Lines split the width into equal parts, and each one is then shifted by a
                ' growing share of xOffset. With 3 lines, width 1364 and offset 10, the shares are
                ' 0.5, 1 and 1.5, giving 346, 692 and 1038 instead of 341, 682 and 1023. The
                ' centre line moves by exactly xOffset.
                x = CInt(((i + 1) * myCameraResolution.Width) / (VerticalLineCount + 1) + (xOffset * ((2.0 * (i + 1)) / (VerticalLineCount + 1))))

                ' OffsetVerticalAlignmentLines counts lines by the V and H name prefixes, so these
                ' names must keep them.
                NewLine.UserName = "V" & (i + 1)
                NewLine.StartPoint = New PointF(x, 0)
                NewLine.EndPoint = New PointF(x, (myCameraResolution.Height))
                ' The lines are locked so mouse work on the viewer cannot select, move or reshape
                ' them.
                NewLine.CanMirror = False
                NewLine.CanMove = False
                NewLine.CanResize = False
                NewLine.CanRotate = False
                NewLine.CanSelect = False
                AlignmentLayer.Items.Add(NewLine)
            Next
        End If

        Dim y As Integer
        If HorizontalLineCount > 0 Then
            For i As Integer = 0 To HorizontalLineCount - 1
                Dim NewLine As New LineAnnotation
                NewLine.Outline = New AnnotationPen(mAlignmentLineColor)
                NewLine.Outline.Width = WidthPt

                ' Horizontal lines are evenly spaced with no offset; e.g. 3 lines at height 876
                ' land at 219, 438 and 657.
                y = CInt(((i + 1) * myCameraResolution.Height) / (HorizontalLineCount + 1))

                NewLine.UserName = "H" & (i + 1)
                NewLine.StartPoint = New PointF(0, y)
                NewLine.EndPoint = New PointF(myCameraResolution.Width, y)
                NewLine.CanMirror = False
                NewLine.CanMove = False
                NewLine.CanResize = False
                NewLine.CanRotate = False
                NewLine.CanSelect = False
                AlignmentLayer.Items.Add(NewLine)
            Next
        End If


    End Sub

    ''' <summary>
    ''' When any annotation is selected, the result of NudgeAnnotation is returned and the base is
    ''' not called, so keys that do not nudge are reported as unhandled instead of reaching normal
    ''' dialog-key processing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal KeyData As Keys) As Boolean
        ' Fix bug 7415. Allow the user to "nudge" a selected ROI
        Dim SelectedAnnotations As AnnotationUI() = CType(annvwrImageDisplay, Atalasoft.Annotate.UI.AnnotateViewer).Annotations.SelectedAnnotations

        If SelectedAnnotations Is Nothing OrElse SelectedAnnotations.Length = 0 Then
            Return MyBase.ProcessDialogKey(KeyData)
        End If

        Dim Nudged As Boolean = dotAnnotateExtensions.Utility.NudgeAnnotation(SelectedAnnotations.ToList, KeyData)

        ' The position label, the AccuracyCheck step-height planes and the tracking search area
        ' are refreshed only when exactly one annotation was moved.
        If Nudged And SelectedAnnotations.Length = 1 Then
            UpdateRoiPositionLabel(SelectedAnnotations(0))

            If mMode = ModeValue.AccuracyCheck Then
                PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location, myRegionOfInterest.Size))
            End If

            If Not myPartTrackingForm Is Nothing AndAlso myPartTrackingForm.PartTrackingEnabled Then
                UpdateSearchArea()
            End If
        End If

        Return Nudged
    End Function

    Public Sub UpdatePhaseAmplitudeStatusInfo()
    End Sub

    Private Sub ctxmnuAnnotateViewer_Opening(sender As Object, e As CancelEventArgs) Handles ctxmnuAnnotateViewer.Opening
        ' The square-bounds item appears only while the ROI is the active annotation, and it is
        ' enabled only when the ROI is not already square.
        Dim ROIIsActive As Boolean = annvwrImageDisplay.Annotations.ActiveAnnotation Is myRegionOfInterest

        AcquireContextMenuItem.Text = "Acquire..."
        tsmiSquareROIBounds.Visible = ROIIsActive
        tsmiSquareROIBounds.Enabled = (myRegionOfInterest.Size.Width <> myRegionOfInterest.Size.Height)
    End Sub
    Private Sub CrossHairsContextMenuItem_Click(sender As Object, e As EventArgs)
        ' The overlay visibility follows the check state even when the trigger driver is missing
        ' and no pattern is sent.
        AlignmentLayer.Visible = CrossHairsContextMenuItem.Checked

        Dim patternGenerator As DFPTriggerDriver
        Dim patternController = DriverMgr.singleton.drv_camera_trigger
        If patternController Is Nothing Then
            MsgBox("Camera trigger driver not found.")
        Else
            ' A new DFPTriggerDriver wraps the controller on each click; checked sends the
            ' crosshair pattern and unchecked sends the disable pattern.
            patternGenerator = New DFPTriggerDriver(patternController)
            If CrossHairsContextMenuItem.Checked Then
                patternGenerator.setPattern(DFPPatterns.CrosshairPattern)
            Else
                patternGenerator.setPattern(DFPPatterns.DisablePattern)
            End If
        End If

    End Sub

    Private Sub OpenThermalProfilerContextMenuItem_Click(sender As Object, e As EventArgs)
        RaiseEvent LaunchThermalProfiler(Me)
    End Sub

    Private Sub AcquireContextMenuItem_Click(sender As Object, e As EventArgs)
        Acquire(SpecializedPartTrackingFunctionValue.DoNothing)
    End Sub
    Private Sub tsmiStandby_Click(sender As Object, e As EventArgs)
        RaiseEvent SetProjectorToStandby(Me)
    End Sub


    Private Sub tsmiAlignmentGrid_Click(sender As Object, e As EventArgs)
        ' The check state is toggled here, saved to user configuration and applied, and then
        ' StartLiveView restarts live view on the trigger board.
        tsmiAlignmentGrid.Checked = Not tsmiAlignmentGrid.Checked
        UserConfiguration.Singleton().AlignmentGridVisible = tsmiAlignmentGrid.Checked
        AlignmentGridVisible(tsmiAlignmentGrid.Checked)
        StartLiveView()
    End Sub

    ''' <summary>
    ''' The configurator is always updated. With state False, the line count stays (0,0) and the
    ''' size stays empty. With True, X=1 and Y=3 go to SetLineCount in that order, and the size
    ''' comes from the equipment type. Equipment not listed also leaves the size empty. A null
    ''' parent throws before anything is sent.
    ''' </summary>
    Public Shared Sub AlignmentGridVisible(ByVal state As Boolean, ByVal ConfigurationIndicatorParent As Form)
        Dim LineCount As Point
        Dim ProjectionSize As Size

        If ConfigurationIndicatorParent Is Nothing Then
            Throw New Exception("ConfigurationIndicatorParent cannot be null.")
        End If

        If state = True Then

            LineCount = New Point(1, 3)

            Select Case AnalysisEngine.singleton().Equipment
                Case AnalysisEngine.Equipment_t.AkromerixLX_10, AnalysisEngine.Equipment_t.AkromerixDF3,
                     AnalysisEngine.Equipment_t.QC1700
                    ProjectionSize = New Size(1364, 876)

                Case AnalysisEngine.Equipment_t.UQT001
                    ProjectionSize = New Size(1332, 933)

                Case AnalysisEngine.Equipment_t.UQT004
                    ProjectionSize = New Size(2716, 1600)

            End Select

        End If

        ' These calls run for both states, so hiding the grid sends zero lines and an empty size.
        ProjectorConfigurator.Singleton.SetProjectionSize(ProjectionSize)
        ProjectorConfigurator.Singleton.SetLineCount(LineCount.X, LineCount.Y)

        ProjectorConfigurator.Singleton.Update(ConfigurationIndicatorParent)

    End Sub

    Private Sub AlignmentGridVisible(ByVal state As Boolean)
        ' The MDI parent hosts the indicator; on a form with no MDI parent the shared overload
        ' throws.
        AlignmentGridVisible(state, Me.MdiParent)
        AlignmentLayer.Visible = state
    End Sub

    ''' <summary>
    ''' The call order is: wait for any pending upload, then pause the camera, end and re-prepare
    ''' live view, and wait again. The indicator is then reset, the camera resumes, and live view
    ''' starts. Each wait polls every 10 ms with no timeout, and DoEvents keeps the UI pumping, so
    ''' other UI events can run during the wait.
    ''' </summary>
    Public Shared Sub StartLiveView()
        'Since the camera trigger board generates DFP patterns when acquiring, a Live View
        'must be started before allowing a user to make adjustments to the DFP, e.g. Focus, zoom, tilt or 
        'horizontal adjustments.

        While (DriverMgr.singleton().drv_camera_trigger().isUploading())
            ' Wait for the upload to finish.
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While

        DriverMgr.singleton().drv_camera().pause()

        DriverMgr.singleton().drv_camera_trigger().endLiveView()
        DriverMgr.singleton().drv_camera_trigger().prepareForLiveView()
        While (DriverMgr.singleton().drv_camera_trigger().isUploading())
            ' Wait for the upload to finish.
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While

        ' This reset matches the UPLOAD_COMPLETE handler, so the indicator is restored even when
        ' the form is hidden and that handler's Invoke was skipped.
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Visible = False
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Parent.Enabled = True
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.ProgressValue = 0

        DriverMgr.singleton().drv_camera().resume()
        DriverMgr.singleton().drv_camera_trigger().startLiveView()
    End Sub

    ''' <summary>
    ''' Like StartLiveView, but with no wait before pausing; it leaves the camera paused and live
    ''' view off after the measurement upload completes.
    ''' </summary>
    Public Shared Sub PrepareForMeasurement()
        DriverMgr.singleton().drv_camera().pause()
        DriverMgr.singleton().drv_camera_trigger().endLiveView()
        DriverMgr.singleton().drv_camera_trigger().prepareForMeasurement()

        While (DriverMgr.singleton().drv_camera_trigger().isUploading())
            ' Wait for the upload to finish.
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While

        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Visible = False
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Parent.Enabled = True
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.ProgressValue = 0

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

    ''' <summary>
    ''' AddHandler adds a handler on each call, so calling this twice makes every event reach its
    ''' handler twice.
    ''' </summary>
    Private Sub SubscribeToEngineEvents()
        AddHandler EventMgr.singleton.UPLOAD_START, AddressOf Projector_UPLOAD_START
        AddHandler EventMgr.singleton.UPLOAD_CHUNK_START, AddressOf Projector_UPLOAD_CHUNK_START
        AddHandler EventMgr.singleton.UPLOAD_CHUNK_PROGRESS, AddressOf Projector_UPLOAD_CHUNK_PROGRESS
        AddHandler EventMgr.singleton.UPLOAD_COMPLETE, AddressOf Projector_UPLOAD_COMPLETE
        AddHandler EventMgr.singleton.UPLOAD_ERROR, AddressOf Projector_UPLOAD_ERROR
        AddHandler EventMgr.singleton.ANALYSIS_START, AddressOf Engine_ANALYSIS_START
        AddHandler EventMgr.singleton.ROI_ANALYZED, AddressOf Engine_ROI_ANALYZED
        AddHandler EventMgr.singleton.ANALYSIS_END, AddressOf Engine_ANALYSIS_END
        AddHandler EventMgr.singleton.SAVE_COMPLETE, AddressOf Engine_SAVE_COMPLETE
        AddHandler EventMgr.singleton.CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
        AddHandler EventMgr.singleton.CAMERA_LIVE_ON, AddressOf Engine_CAMERA_LIVE_ON
        AddHandler EventMgr.singleton.DAQ_IMAGE, AddressOf Engine_DAQ_IMAGE
        AddHandler EventMgr.singleton.DAQ_RESULT, AddressOf Engine_DAQ_RESULT
        AddHandler EventMgr.singleton.DAQ_START, AddressOf Engine_DAQ_START
        AddHandler EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Engine_ENGINE_STATE_CHANGED
        AddHandler EventMgr.singleton.FAILURE, AddressOf Engine_FAILURE
        AddHandler EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf ThermalProfiler_STATE_CHANGED
    End Sub

    Private Sub Projector_UPLOAD_START(ByVal e As EventUploadStart)
        ' Hidden forms drop the event; Invoke is synchronous, so the raising code waits until the
        ' handler finishes on the form's thread.
        If Me.Visible Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.UPLOAD_START_delegate(AddressOf Projector_UPLOAD_START_HANDLER), args)
        End If
    End Sub
    Private Sub Projector_UPLOAD_START_HANDLER(ByVal e As EventUploadStart)
        ' Multi-chunk uploads get a progress range of 0 to ChunkCount, e.g. 4 chunks give 0–4
        ' starting at 0; a single chunk hides the progress bar.
        If e.ChunkCount > 1 Then
            ProjectorConfigurator.Singleton.ConfiguratingIndicator.SetProgressRange(0, e.ChunkCount)
            ProjectorConfigurator.Singleton.ConfiguratingIndicator.ShowProgress = True
            ProjectorConfigurator.Singleton.ConfiguratingIndicator.ProgressValue = 0
            Return
        End If

        ProjectorConfigurator.Singleton.ConfiguratingIndicator.ShowProgress = False
    End Sub

    Private Sub Projector_UPLOAD_CHUNK_START(ByVal e As EventUploadChunkStart)
        If Me.Visible Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.UPLOAD_CHUNK_START_delegate(AddressOf Projector_UPLOAD_CHUNK_START_HANDLER), args)
        End If
    End Sub
    Private Sub Projector_UPLOAD_CHUNK_START_HANDLER(ByVal e As EventUploadChunkStart)
        ' The bar is advanced only when UPLOAD_START turned it on, with its value set to the
        ' chunk's index.
        If ProjectorConfigurator.Singleton.ConfiguratingIndicator.ShowProgress Then
            ProjectorConfigurator.Singleton.ConfiguratingIndicator.ProgressValue = e.ChunkIndex
        End If
    End Sub

    Private Sub Projector_UPLOAD_CHUNK_PROGRESS(ByVal e As EventUploadChunkProgress)
        If Me.Visible Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.UPLOAD_CHUNK_PROGRESS_delegate(AddressOf Projector_UPLOAD_CHUNK_PROGRESS_HANDLER), args)
        End If
    End Sub
    Private Sub Projector_UPLOAD_CHUNK_PROGRESS_HANDLER(ByVal e As EventUploadChunkProgress)

    End Sub

    Private Sub Projector_UPLOAD_COMPLETE(ByVal e As EventUploadComplete)
        If Me.Visible Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.UPLOAD_COMPLETE_delegate(AddressOf Projector_UPLOAD_COMPLETE_HANDLER), args)
        End If
    End Sub
    Private Sub Projector_UPLOAD_COMPLETE_HANDLER(ByVal e As EventUploadComplete)

        ' Hides the indicator, re-enables its parent and zeroes the bar once the upload finishes.
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Visible = False
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.Parent.Enabled = True
        ProjectorConfigurator.Singleton.ConfiguratingIndicator.ProgressValue = 0

    End Sub

    Private Sub Projector_UPLOAD_ERROR(ByVal e As EventUploadError)
        If Me.Visible Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.UPLOAD_ERROR_delegate(AddressOf Projector_UPLOAD_ERROR_HANDLER), args)
        End If
    End Sub
    Private Sub Projector_UPLOAD_ERROR_HANDLER(ByVal e As EventUploadError)
        ' The error is logged first; because the message box is shown inside Invoke, the raising
        ' code stays blocked until the user dismisses it.
        LogFile.info("DFP Surface Measurement", "Projector_UPLOAD__ERROR_HANDLER: " + e.ErrorMessage())

        MessageBox.Show("There was an error uploading to projector:" & ControlChars.Lf & e.ErrorMessage())

    End Sub

    Private Sub Engine_ANALYSIS_START(ByVal e As EventResult)
        ' Analysis starts during DFP calibration, profile acquisitions with an index of zero or
        ' more, and pre-profile tracking are ignored before any cross-thread Invoke is made.
        If mMode = ModeValue.CalibrateDFP OrElse e.ProfileAcqIndex > -1 OrElse Globals.Singleton.PreProfileTrack Then
            Return
        End If

        If (Me.Visible) Then
            Dim args(0) As Object
            args(0) = e
            Me.Invoke(New EventMgr.ANALYSIS_START_delegate(AddressOf Engine_ANALYSIS_START_Handler), args)
        End If
    End Sub

End Class
