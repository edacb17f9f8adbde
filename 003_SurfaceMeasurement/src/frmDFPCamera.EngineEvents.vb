' Reacts to events from the analysis engine, the camera driver and the thermal profiler for the
' camera form, and updates the form and its result windows. Most handlers run on the engine's
' thread and use Me.Invoke to pass the event to a matching _Handler method on the UI thread. Many
' of them first skip the event when the form is hidden or when it belongs to a profile
' acquisition. Per measurement, ANALYSIS_START opens a result window stored in ResultWindow under
' the recipe result Id, ROI_ANALYZED advances its progress bar, and ANALYSIS_END fills it in and
' re-enables the form's controls. SAVE_COMPLETE detaches the output writer that ANALYSIS_START
' registered in OutputWriters.
#Region "Imports"


Imports Velmerel.StudioControls
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.PartTracking
Imports VelmeRel.Recipe
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Memory
Imports Atalasoft.Imaging.WinControls
Imports System.Threading
Imports VelmeRel.Processing

#End Region ' Imports

Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

#Region "Events"

#End Region ' Events

#Region "Private"

    '-----------------------------------------------------------------------------------------------
    ' Subcribe return to True after call SubsribeToEngineEvents
    ' InitializeGrabThread called whenever page is activated even if engine events are abstracted  
    ' to another form like frmssMainScreen. We keep Subscribed from being called on each activation.
    '-----------------------------------------------------------------------------------------------

#End Region ' Private

#Region "Controls"

#End Region ' Controls

    ' --------------------------------------------------------------------------
    Private Sub Engine_ANALYSIS_START_Handler(ByVal e As VelmeRel.Engine.EventResult)

        ' When the form is only capturing a part-tracking model, the full-field intensity is
        ' cropped to the model outline and handed to the part-tracking form, and the method exits.
        ' No result window is opened and MeasurementCompleted is not raised. For example, outline
        ' bounds (10.4, 20.6, 99.7, 50.2) round to a crop rectangle of (10, 21, 100, 50).
        If mSpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.AcquireImageModel Then
            Dim img As New VelmeRel.Algorithms.akx_phase()
            img.intensity = e.Intensity_FullField
            img.crop(Rectangle.Round(annModelOutline.Bounds))
            ' The cropped brightness becomes a byte matrix that is set as the model, and the first
            ' model slot is selected so tracking can start right away.
            myPartTrackingForm.SetImageModel(New MatrixByte(img.brightness()).byte_matrix)
            myPartTrackingForm.SelectedModelIndex = 0
            myPartTrackingForm.Focus()
            myPartTrackingForm.PartTrackingEnabled = True
            Exit Sub
        End If

        ' The Finally below runs on every way out of this block, including both Returns; when no
        ' analysis follows, it re-enables the viewer controls and raises MeasurementCompleted here.
        If RecipeProcessor.singleton.PartTracker IsNot Nothing Then
            Dim analysisProceeds As Boolean = False
            Try
                If myPartTrackingForm.RetainAcquiredTargetImages Then
                    Dim phases As List(Of Intensity16) = e.Intensity_FullField
                    ' Only the first full-field image with the target fringe type is kept. If
                    ' there is none, nothing is added and the measurement continues.
                    Dim img As Intensity16 = phases.Where(Function(x) x.fringetype = FringeType_t.target).FirstOrDefault
                    If img IsNot Nothing Then
                        myPartTrackingForm.AddTarget(img, e.AcquireTimestamp, String.Empty)
                    End If
                End If

                ' Tracked parts are found through the recipe group with this exact name. When no
                ' ROI of type ROI is under it, the user is warned and the Finally restores the
                ' form.
                Dim trackedPartsGroup As Group = e.RecipeResult.OnDemand.GroupFromFullNameWithinRecipe("Tracked Parts")
                If trackedPartsGroup.Descendants.Where(Function(x) x.GetType() Is GetType(ROI)).Count() = 0 Then
                    ' No tracked parts found. They may have been PWF'ed out.
                    MessageBox.Show("No tracked parts found.", "Surface Measurement", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                Else
                    ' Stays at (0,0) when the first search area is disabled, so occurrences are
                    ' drawn with no offset. Otherwise it takes the search area's top-left corner
                    ' in camera pixels, because occurrences are placed relative to the search
                    ' area.
                    Dim AcquireRoiOnFullField As Point
                    If RecipeProcessor.singleton().PartTracker.PartTracker.SearchAreaEnabled(0) Then
                        Dim current_roi As NormalizedRectangle = RecipeProcessor.singleton().PartTracker.PartTracker.SearchAreaBounds(0)
                        ' The normalized search rectangle is scaled to absolute pixels using the
                        ' camera resolution from the driver.
                        Dim roi As Rectangle = current_roi.AbsoluteRectangle(DriverMgr.singleton().drv_camera().resolution)
                        AcquireRoiOnFullField = roi.Location
                    End If
                    ' Each direct child ROI's occurrence is outlined in orange on the
                    ' tracked-parts annotation layer.
                    For Each roi As ROI In trackedPartsGroup.Children.Where(Function(x) x.GetType() Is GetType(ROI))
                        VelmeRel.PartTracking.PartTracker.DrawOccurrence(roi.Occurrence, AcquireRoiOnFullField, New AnnotationPen(Color.Orange), TrackedPartsLayer)
                    Next
                End If

                ' Locks the layer after drawing so the user cannot edit the drawn outlines.
                TrackedPartsLayer.Security.Lock()

                ' Engine_ANALYSIS_END also exits when analysis is skipped, so in that case the
                ' Finally here is the only place where controls are restored and
                ' MeasurementCompleted is raised.
                If RecipeProcessor.singleton().SkipRecipeAnalysis Then
                    Return
                End If
                ' Only this assignment stops the Finally from completing the measurement early.
                ' Any earlier Return or exception ends the measurement at once.
                analysisProceeds = True
            Finally
                If Not analysisProceeds Then
                    annvwrImageDisplay.Enabled = True
                    StatusStrip1.Enabled = True
                    SaveFullFieldImageToolStripMenuItem.Enabled = True
                    Me.Cursor = Cursors.Default
                    RaiseEvent MeasurementCompleted(Me)
                End If
            End Try
        End If

        ' Reached when no part tracker exists or when tracking found parts and analysis continues.
        ' The result window created here is later fetched by Id in the ROI and analysis-end
        ' handlers.
        Dim myDAQResult As frmMultiROIDIsplay = New frmMultiROIDIsplay
        ' The aligned-profiles view replaces the default display only when the user has turned off
        ' the 3D graph.
        If Not UserConfiguration.Singleton().Show3DGraph Then
            myDAQResult.DisplacementDisplay.DisplacementDisplay = frmDisplacementDisplay.DisplacementDisplayValue.AlignedProfiles
        End If

        ' Keyed by the recipe result Id. Engine_ANALYSIS_END_Handler looks the window up with this
        ' same key, and Engine_ROI_ANALYZED_HANDLER looks it up with e.Recipe.Id.
        ResultWindow.Add(e.RecipeResult.Id, myDAQResult)

        ' The writer is registered, and its save-complete event hooked, only when results are
        ' saved. Engine_SAVE_COMPLETE_Handler removes both. In Visual Basic, removing a handler
        ' that was never added does nothing.
        If RecipeProcessor.singleton().SaveResults Then
            OutputWriters.Add(e.OutputWriter, myDAQResult)
            AddHandler e.OutputWriter.RoiOutputSaveComplete,
                    New System.EventHandler(Of OutputWriter.RoiOutputSaveCompleteEventArgs)(AddressOf mOutputWriter_RoiOutputSaveComplete)
        End If


        ' The progress bar starts at zero and is shown until Engine_ANALYSIS_END_Handler hides it.
        myDAQResult.ProgressBar.Value = 0
        myDAQResult.ProgressBar.Visible = True
        AddHandler myDAQResult.FormClosing, AddressOf myDAQResult_FormClosing
        AddHandler myDAQResult.OpenDisplacementInSurfaceAnalysis, AddressOf myDAQResult_OpenDisplacementInSurfaceAnalysis

        ' Makes the result window a child of the same MDI parent as this form, so it opens inside
        ' the main window.
        myDAQResult.MdiParent = Me.MdiParent

        ' Picks a fixed window size only for these exact primary-monitor sizes. Any other size
        ' keeps the form's default size.
        Select Case System.Windows.Forms.SystemInformation.PrimaryMonitorSize
            Case New System.Drawing.Size(2560, 1440)
                myDAQResult.Size = New System.Drawing.Size(2183, 862)
            Case New System.Drawing.Size(1920, 1200)
                myDAQResult.Size = New System.Drawing.Size(1637, 662)
            Case New System.Drawing.Size(1600, 1200), New System.Drawing.Size(1680, 1050)
                myDAQResult.Size = New System.Drawing.Size(1364, 560)
            Case Else
        End Select

        ' Centers the progress bar in the client area. For example, a 1000-pixel-wide client and a
        ' 200-pixel-wide bar give x = 500 - 100 = 400. The division gives a Double that is
        ' converted to the Point's integer coordinates.
        myDAQResult.ProgressBar.Location = New Point(myDAQResult.ClientSize.Width / 2 - myDAQResult.ProgressBar.Width / 2,
                                                     myDAQResult.ClientSize.Height / 2 - myDAQResult.ProgressBar.Height / 2)

        ' The maximum is the recipe's ROI count, so each ROI_ANALYZED event can set Value directly
        ' to the number of ROIs completed.
        myDAQResult.ProgressBar.Maximum = e.RecipeResult.OnDemand.RoiCount
        ' The window stays disabled during analysis and is enabled again in
        ' Engine_ANALYSIS_END_Handler.
        myDAQResult.Enabled = False
        myDAQResult.Show()
        myDAQResult.Refresh()
        myDAQResult.CommonZScaleEnabled = True
        ' The title is the acquisition timestamp. An accuracy check later appends a suffix to it.
        myDAQResult.Text = e.AcquireTimestamp
        myDAQResult.DisplacementDisplay.ShowLateralAxesInPixels = UserConfiguration.Singleton.ShowGraphAxesInPixels
        ' Adds the PSD display and tilt-corrected Z entries to the ROI viewer's context-menu
        ' filter.
        myDAQResult.ROIViewer.ContextMenuFilter += frmRoiViewer.ContextMenuFilterValue.DisplayPSD + frmRoiViewer.ContextMenuFilterValue.ShowTiltCorrectedZ
    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ROI_ANALYZED(ByVal e As VelmeRel.Engine.EventRoiAnalyzed)

        ' Progress updates are ignored while a pre-profile track runs.
        If Globals.Singleton().PreProfileTrack Then Exit Sub ' <--- exit

        ' Only events with ProfileAcqIndex of -1 or lower move the progress bar. Events from
        ' indexed profile acquisitions are dropped.
        If e.ProfileAcqIndex > -1 Then Exit Sub ' <--- exit

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.ROI_ANALYZED_delegate(AddressOf Engine_ROI_ANALYZED_HANDLER), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ROI_ANALYZED_HANDLER(ByVal e As VelmeRel.Engine.EventRoiAnalyzed)

        ' If no window exists for this recipe (for example, the window was closed or never
        ' created), the update is dropped without error.
        Dim Key As Guid = e.Recipe.Id
        If ResultWindow.ContainsKey(Key) Then
            With ResultWindow(Key)

                ' For example, RoiCompleted 3 of RoiTotal 8 gives "Processing Region 3 of 8" and
                ' moves the bar to 3.
                .ProgressBar.Text = "Processing Region " & e.RoiCompleted & " of " & e.RoiTotal
                .ProgressBar.Value = e.RoiCompleted

            End With
        End If

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ANALYSIS_END(ByVal e As VelmeRel.Engine.EventResult)

        '-------------------------------------------------------------------
        ' In calibration mode, master measure the target with phase analysis
        ' to produce average fringe period. This is only a side effect of
        ' the "getContinuousProfile" method.
        '-------------------------------------------------------------------
        If mMode = ModeValue.CalibrateDFP Then Exit Sub

        ' Apart from calibration mode, each of the following exits mirrors a case in which
        ' Engine_ANALYSIS_START_Handler opened no window or has already completed the measurement.
        If e.ProfileAcqIndex > -1 Then Exit Sub

        If Globals.Singleton().PreProfileTrack Then Exit Sub

        ' With analysis skipped, Engine_ANALYSIS_START_Handler has already restored the controls
        ' and raised MeasurementCompleted, so nothing is left to do here.
        If RecipeProcessor.singleton().SkipRecipeAnalysis Then Exit Sub

        If RecipeProcessor.singleton().PartTracker IsNot Nothing Then
            ' When part tracking found no ROIs, the user has already been warned and no result
            ' window exists.
            If e.RecipeResult.OnDemand.RoiCount = 0 Then Exit Sub
        End If

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.ANALYSIS_END_delegate(AddressOf Engine_ANALYSIS_END_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ANALYSIS_END_Handler(ByVal e As VelmeRel.Engine.EventResult)

        Try

            ' Processes pending window messages before the result window is looked up.
            System.Windows.Forms.Application.DoEvents() ' 11/7/22 (Don't think this is necessary anymore)
            Dim myDAQResult As frmMultiROIDIsplay = ResultWindow.Item(e.RecipeResult.Id)

            ' A missing window ends the handler with an exception. The Finally still re-enables
            ' the form and raises MeasurementCompleted.
            If myDAQResult Is Nothing Then
                Throw New System.Exception("Result window not found")
            End If

            ' Save options are built from the user configuration for each result, so configuration
            ' changes made between measurements take effect.
            Dim AKMsaveOptions As New VelmeRel.Algorithms.AKMSaveOptions
            UserConfiguration.Singleton.ConfigureAKMSaveOptions(AKMsaveOptions)
            myDAQResult.AkxDispSaveOptions = AKMsaveOptions

            ' Hides the progress bar, enables the window and gives it focus, ending the busy state
            ' set in Engine_ANALYSIS_START_Handler.
            myDAQResult.ProgressBar.Visible = False
            myDAQResult.Enabled = True
            myDAQResult.Focus()

            If RecipeProcessor.singleton().SaveResults Then
                ' Records how many output files the recipe will write, passing False to
                ' OutputFileCount.
                myDAQResult.FilesToSave = e.RecipeResult.OnDemand.OutputFileCount(False)
            End If

            If Not e.RecipeResult Is Nothing Then

                ' Set the gauges
                Select Case mMode

                    ' Only the standard and accuracy-check modes assign a recipe to the window.
                    ' Any other mode leaves it without one.
                    Case ModeValue.Standard

                        ' Listeners receive the analyzed recipe before the window is given it.
                        RaiseEvent RecipeAnalyzed(Me, e.RecipeResult.OnDemand)
                        ' PWF colors for outlines and gauge results are used only when the recipe
                        ' tool is in Simple mode. Otherwise both are cleared so an earlier setting
                        ' does not carry over.
                        If mRecipeTool.Mode = RecipeTool.ModeValue.Simple Then
                            myDAQResult.ROIViewer.OutlineWithPWFcolors = True
                            myDAQResult.IncludeGaugePWFresult = True
                        Else
                            myDAQResult.ROIViewer.OutlineWithPWFcolors = False
                            myDAQResult.IncludeGaugePWFresult = False
                        End If
                        myDAQResult.RecipeGaugeName = String.Empty
                        myDAQResult.Recipe = e.RecipeResult.OnDemand

                    Case ModeValue.AccuracyCheck

                        ' Marks the window title, which holds the acquisition timestamp, as an
                        ' accuracy-check result.
                        myDAQResult.Text &= " (Accuracy Check)"
                        myDAQResult.RecipeGaugeName = String.Empty
                        myDAQResult.Recipe = e.RecipeResult.OnDemand

                End Select

            End If

        Finally
            ' Runs on success and on any exception, so the form is never left disabled and
            ' MeasurementCompleted is raised once for each analyzed measurement.
            annvwrImageDisplay.Enabled = True
            StatusStrip1.Enabled = True
            SaveFullFieldImageToolStripMenuItem.Enabled = True
            RaiseEvent MeasurementCompleted(Me)
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_SAVE_COMPLETE(ByVal e As VelmeRel.Engine.EventResult)

        ' Saves from hidden forms or from indexed profile acquisitions are not processed.
        If Not Me.Visible Then Exit Sub

        If e.ProfileAcqIndex > -1 Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.SAVE_COMPLETE_delegate(AddressOf Engine_SAVE_COMPLETE_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_SAVE_COMPLETE_Handler(ByVal e As VelmeRel.Engine.EventResult)

        ' Detaches the handler added in Engine_ANALYSIS_START_Handler so the finished writer does
        ' not keep calling this form.
        RemoveHandler e.OutputWriter.RoiOutputSaveComplete, AddressOf mOutputWriter_RoiOutputSaveComplete

        OutputWriters.Remove(e.OutputWriter)
    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_CAMERA_IMAGE(ByVal e As VelmeRel.Engine.EventCameraImage)

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.CAMERA_IMAGE_delegate(AddressOf Engine_CAMERA_IMAGE_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_CAMERA_IMAGE_Handler(ByVal e As VelmeRel.Engine.EventCameraImage)

        ' Repaints the viewer. Its image is the shared buffer the camera grabs into, so this shows
        ' the latest frame.
        annvwrImageDisplay.Refresh()

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_CAMERA_LIVE_ON(ByVal e As VelmeRel.Engine.EventNoData)

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.CAMERA_LIVE_ON_delegate(AddressOf Engine_CAMERA_LIVE_ON_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_CAMERA_LIVE_ON_Handler(ByVal e As VelmeRel.Engine.EventNoData)

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_DAQ_IMAGE(ByVal e As VelmeRel.Engine.EventImage)

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_IMAGE_delegate(AddressOf Engine_DAQ_IMAGE_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_DAQ_RESULT(ByVal e As VelmeRel.Engine.EventResult)

        '-----------------------------------------------------------------------
        ' Engine single thread will call this handler
        '-----------------------------------------------------------------------

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_RESULT_delegate(AddressOf Engine_DAQ_RESULT_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_DAQ_RESULT_Handler(ByVal e As VelmeRel.Engine.EventResult)

        '-----------------------------------------------------------------------
        ' Main thread will call the following method which is invoked
        ' by the engine single thread.
        '-----------------------------------------------------------------------

        If ThermalProfiler.singleton().IsRunning Then Exit Sub

        ' After an acquisition, the alignment grid is shown again if its menu item is checked,
        ' except during DFP calibration. Live view then restarts. Nothing happens here while the
        ' thermal profiler runs.
        If mMode <> ModeValue.CalibrateDFP AndAlso _
            (tsmiAlignmentGrid IsNot Nothing) AndAlso tsmiAlignmentGrid.Checked Then
            AlignmentGridVisible(True)
        End If

        StartLiveView()

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_DAQ_START(ByVal e As VelmeRel.Engine.EventNoData)

        ' Avoid multiple windows piled up after form disposed
        ' (Pending method invocations might cause this problem)
        If Not Me.Visible Then Exit Sub

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_START_delegate(AddressOf Engine_DAQ_START_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_DAQ_START_Handler(ByVal e As VelmeRel.Engine.EventNoData)

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ENGINE_STATE_CHANGED(ByVal e As VelmeRel.Engine.EventEngineStateChanged)

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Engine_ENGINE_STATE_CHANGED_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As VelmeRel.Engine.EventEngineStateChanged)
        ' AcquisitonStarted pairs an acq_start with the next idle, so a return to idle without a
        ' started acquisition changes nothing.
        Select Case e.state

            Case AnalysisEngine.State_t.acq_start

                AcquisitonStarted = True

            Case AnalysisEngine.State_t.idle

                If AcquisitonStarted Then
                    ' While the thermal profiler runs, the controls stay disabled.
                    ' PROFILER_STATE_CHANGED_Handler enables them when it stops.
                    If Not ThermalProfiler.singleton().IsRunning Then 'Otherwise this gets done when profiling completed
                        StatusStrip1.Enabled = True
                        annvwrImageDisplay.Enabled = True
                        SaveFullFieldImageToolStripMenuItem.Enabled = True
                        Me.Cursor = Cursors.Default
                    End If

                    ' Cleared so later idle states do not re-enable the controls again.
                    AcquisitonStarted = False
                End If
        End Select
    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_FAILURE(ByVal e As VelmeRel.Engine.EventFailure)

        ' The following method may be invoke many times
        Me.Invoke(New VelmeRel.Engine.EventMgr.FAILURE_delegate(AddressOf Engine_FAILURE_Handler), New Object() {e})

    End Sub

    ' --------------------------------------------------------------------------
    Private Sub Engine_FAILURE_Handler(ByVal e As VelmeRel.Engine.EventFailure)

        '-----------------------------------------------------------------------
        ' Main thread will call the following method which is invoked
        ' by the engine single thread.
        '-----------------------------------------------------------------------

        If Not AnalysisEngine.singleton().estop Then
            ' The error dialog is suppressed during an emergency stop. The controls below are
            ' still restored either way.
            MessageBox.Show(e.Msg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Controls are restored only when no thermal profiling is running, as in the idle-state
        ' handler.
        If Not ThermalProfiler.singleton().IsRunning Then
            StatusStrip1.Enabled = True
            annvwrImageDisplay.Enabled = True
            SaveFullFieldImageToolStripMenuItem.Enabled = True
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Profiler events are passed to the UI thread only while the form is visible.
    ''' </summary>
    Private Sub ThermalProfiler_STATE_CHANGED(e As EventProfilerStateChanged)
        If Visible Then
            Me.Invoke(New EventMgr.PROFILER_STATE_CHANGED_delegate(AddressOf PROFILER_STATE_CHANGED_Handler), New Object() {e})
        End If
    End Sub

    ''' <summary>
    ''' All three controls follow the profiler's running state: disabled while it runs and enabled
    ''' when it is not.
    ''' </summary>
    Private Sub PROFILER_STATE_CHANGED_Handler(e As EventProfilerStateChanged)
        ' StatusStrip1 is set first and the other two controls copy its value, so they always
        ' agree.
        StatusStrip1.Enabled = Not ThermalProfiler.singleton().IsRunning
        annvwrImageDisplay.Enabled = StatusStrip1.Enabled
        SaveFullFieldImageToolStripMenuItem.Enabled = StatusStrip1.Enabled
    End Sub

    ''' <summary>
    ''' Run on every page activation. The Subscribed flag makes sure engine events are subscribed
    ''' only once, so handlers are not attached twice.
    ''' </summary>
    Private Sub InitializeGrabThread()
        If Subscribed = False Then
            SubscribeToEngineEvents()
            Subscribed = True
        End If

        ' The camera driver is taken from the driver manager and supplies both the image size and
        ' the continuous grab.
        Dim drv As VelmeRel.Engine.Drivers.ICameraDriver = DriverMgr.singleton().drv_camera()

        ' The shared image is created once, at the camera's resolution. Continuous grabbing is
        ' started into its pixel memory, row stride and pixel format, so the camera writes frames
        ' straight into this image.
        If Globals.Singleton().AtalasoftImage1 Is Nothing Then 'This never gets re-initialized
            Globals.Singleton().AtalasoftImage1 = _
                New AtalaImage(drv.resolution.Width, drv.resolution.Height, _
                               CType(2498570, Atalasoft.Imaging.PixelFormat), Color.Transparent)
            drv.grabContinuous(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage1), _
                               Globals.Singleton().AtalasoftImage1.RowStride, _
                               Globals.Singleton().AtalasoftImage1.PixelFormat)

        End If

        ' The display viewer and the shared ROI viewer both show the same image object, so both
        ' see each grabbed frame.
        annvwrImageDisplay.Image = Globals.Singleton().AtalasoftImage1
        Globals.Singleton().ROIViewer.Image = Globals.Singleton().AtalasoftImage1

        Select Case AnalysisEngine.singleton().Equipment
            ' For DFP equipment, the frame rate is set to 7 frames per second. For other
            ' equipment, the frame rate is left unchanged.
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.DFP_ss
                ' Set frame rate to slow speed to keep the current exposure time
                DriverMgr.singleton().drv_camera().DesiredFrameRate = 7.0F
            Case Else
                ' Engine file/exp_manager.ini sets the Exp Setting
        End Select

    End Sub

End Class
