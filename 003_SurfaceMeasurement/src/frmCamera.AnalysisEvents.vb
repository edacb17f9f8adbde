' Handles engine events for a camera measurement form: acquisition start, per-ROI progress,
' analysis end, save completion, camera images and live-view notices. Most engine handlers first
' drop events the form should ignore, then marshal to a matching _Handler on the UI thread through
' Me.Invoke with a one-element argument array. The start handler creates a result window and
' stores it in ResultWindow under the recipe result Id, and the progress and end handlers find it
' again by Id. The controls disabled for a measurement are re-enabled, and MeasurementCompleted is
' raised, either by the start handler when analysis will not follow or by the end handler's
' Finally block.
Imports VelmeRel
Imports Atalasoft.Annotate.UI

Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

#Region "Specialized Part Tracking Form Control"

#End Region

#Region "Missing Part Processing"
#End Region

    'database of displays being updated with analysis results, so the OnDemandROI events can find the correct form to update

    Private Sub Engine_ANALYSIS_START_Handler(e As VelmeRel.Engine.EventResult)

        ' In image-model mode the full-field intensity is cropped to the model outline annotation
        ' and passed to the part tracking form as model 0. No result window is created, because
        ' the method returns before any tracking or analysis setup.
        If (mSpecializedPartTrackingFunction = SpecializedPartTrackingFunctionValue.AcquireImageModel) Then
            Dim newModel As New VelmeRel.Algorithms.akx_phase
            newModel.intensity = e.Intensity_FullField
            ' Rectangle.Round rounds each floating bound to whole pixels; for example, bounds
            ' (10.4, 20.6, 99.7, 50.2) become (10, 21, 100, 50).
            newModel.crop(Rectangle.Round(annModelOutline.Bounds)) ' user has clicked the acquire image model
            myPartTrackingForm.SetImageModel(New VelmeRel.Algorithms.MatrixByte(newModel.brightness).get(True))
            myPartTrackingForm.SelectedModelIndex = 0

            myPartTrackingForm.Focus()
            myPartTrackingForm.PartTrackingEnabled = True
            Exit Sub    'just grab image and return to normal live image display

        End If
        ' The part tracking block runs only when the recipe processor has a tracker; otherwise
        ' control goes straight to creating the result window.
        If (VelmeRel.Engine.RecipeProcessor.singleton.PartTracker IsNot Nothing) Then
            ' Stays False on each early Exit Sub and on any exception, so the Finally block
            ' restores the UI and raises MeasurementCompleted. It becomes True only when recipe
            ' analysis will follow, and then the analysis-end handler does that cleanup.
            Dim analysisProceeds As Boolean = False
            Try
                ' When retaining targets is on, each acquisition's brightness is added with its
                ' timestamp and an empty string.
                If myPartTrackingForm.RetainAcquiredTargetImages Then
                    Dim newTarget As New VelmeRel.Algorithms.akx_phase
                    newTarget.intensity = e.Intensity_FullField
                    myPartTrackingForm.AddTarget(newTarget.brightness, e.AcquireTimestamp, String.Empty)
                End If

                ' The group whose ROI children are drawn as occurrences below.
                Dim trackedBinAreaMatchTargets As VelmeRel.Recipe.Group = e.RecipeResult.OnDemand.GroupFromFullNameWithinRecipe("Tracked Parts")
                ' locate all tracked parts
                If (e.RecipeResult.OnDemand.Descendants.Where(Function(x As VelmeRel.Recipe.AnalysisRecipeBase) x.GetType Is GetType(VelmeRel.Recipe.ROI)).Count = 0) Then
                    ' Reached when no descendant anywhere in the on-demand recipe has exactly type
                    ' ROI; the GetType comparison does not count subclasses. The Finally block
                    ' still re-enables the UI.
                    MessageBox.Show("No tracked parts found.", "Surface Measurement", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' The origin passed to DrawOccurrence defaults to (0, 0). When search area 0 is
                ' enabled, it becomes that area's top-left corner, converted to absolute pixels at
                ' the camera resolution.
                Dim UpLeft As New System.Drawing.Point(0, 0)
                If VelmeRel.Engine.RecipeProcessor.singleton().PartTracker.PartTracker.SearchAreaEnabled(0) Then
                    Dim absSearchArea As Rectangle = VelmeRel.Engine.RecipeProcessor.singleton().PartTracker.PartTracker.SearchAreaBounds(0).AbsoluteRectangle(VelmeRel.Engine.DriverMgr.singleton().drv_camera.resolution)
                    UpLeft = absSearchArea.Location
                End If

                ' display occurrence ovals for entire part
                For Each roi As VelmeRel.Recipe.ROI In trackedBinAreaMatchTargets.Children.Where(Function(x As VelmeRel.Recipe.AnalysisRecipeBase) x.GetType Is GetType(VelmeRel.Recipe.ROI))
                    ' Only the direct ROI children of the tracked group are drawn, whereas the
                    ' check above counted descendants of the whole recipe. Each is drawn with an
                    ' orange pen on TrackedPartsLayer.
                    PartTracking.PartTracker.DrawOccurrence(roi.Occurrence,
                                                UpLeft,
                                                New Atalasoft.Annotate.AnnotationPen(Color.Orange),
                                                TrackedPartsLayer)

                Next

                ' The layer is locked once drawing is done. Skipping recipe analysis exits with
                ' analysisProceeds still False, so the Finally block finishes the measurement.
                TrackedPartsLayer.Security.Lock()
                If VelmeRel.Engine.RecipeProcessor.singleton().SkipRecipeAnalysis Then
                    Exit Sub
                End If
                analysisProceeds = True
            Finally
                If Not analysisProceeds Then
                    annvwrImageDisplay.Enabled = True
                    Me.StatusStrip1.Enabled = True
                    Me.SaveFullFieldImageToolStripMenuItem.Enabled = True
                    Me.Cursor = Cursors.Default
                    RaiseEvent MeasurementCompleted(Me)
                End If
            End Try

        End If

        ' Reached when there is no tracker, or when tracking finished and analysis proceeds.
        Dim myDAQResult As New Velmerel.StudioControls.frmMultiROIDIsplay
        myDAQResult.Text = e.AcquireTimestamp

        ' Sizes are chosen only for exact primary monitor sizes; for example, a 1680x1050 monitor
        ' gives 1364x560, and any unlisted size keeps the form's default size.
        Select Case SystemInformation.PrimaryMonitorSize
            Case New Size(2560, 1440)
                myDAQResult.Size = New Size(2183, 862)
            Case New Size(1920, 1200)
                myDAQResult.Size = New Size(1637, 662)
            Case New Size(1600, 1200),
                 New Size(1680, 1050)
                myDAQResult.Size = New Size(1364, 560)
        End Select

        ' In standard mode on ISM equipment, or when ISM is simulated, the window is titled with
        ' the inspection timestamp and the name of the ProfileAcq entry at MeasurementIndex, then
        ' tiled inside the MDI client area.
        If (mMode = ModeValue.Standard And ((VelmeRel.Engine.AnalysisEngine.singleton().Equipment = VelmeRel.Engine.AnalysisEngine.Equipment_t.ISM) Or Globals.Singleton.SimulateISM)) Then
            myDAQResult.Text = Globals.Singleton.InspectionTimestamp & " " & _
                                CType(e.RecipeResult.ProfileAcq, System.Collections.ObjectModel.Collection(Of VelmeRel.Recipe.AnalysisRecipe)).Item(Me.MeasurementIndex).Name
            myDAQResult.StartPosition = FormStartPosition.Manual
            Dim mdiSizeAdj As Size
            ' Needs a non-null MdiParent. The client size is shrunk by 4 pixels each way; if no
            ' MdiClient is found, mdiSizeAdj stays zero-sized.
            For Each childControl As Control In Me.MdiParent.Controls
                If TypeOf childControl Is MdiClient Then
                    mdiSizeAdj = New Size(childControl.Size.Width - 4, childControl.Size.Height - 4)
                    Exit For
                End If
            Next
            ' Windows stack vertically to the right of a 320-pixel strip. For example, a 1604x1204
            ' client gives 1600x1200, and with 3 profile acquisitions each window is 1280x400;
            ' MeasurementIndex 2 then sits at (320, 800).
            myDAQResult.Size = New Size(mdiSizeAdj.Width - 320, CInt(mdiSizeAdj.Height / e.RecipeResult.ProfileAcq.Count))
            myDAQResult.Location = New Point(320, CInt(Me.MeasurementIndex * (mdiSizeAdj.Height / e.RecipeResult.ProfileAcq.Count)))
        End If

        If (Not UserConfiguration.Singleton().Show3DGraph) Then
            myDAQResult.DisplacementDisplay.DisplacementDisplay = Velmerel.StudioControls.frmDisplacementDisplay.DisplacementDisplayValue.SinglePlot
        End If

        ' The key under which the progress and analysis-end handlers look this window up.
        ResultWindow.Add(e.RecipeResult.Id, myDAQResult)
        ' Maps the output writer to its window and subscribes to per-ROI save completion.
        ' Engine_SAVE_COMPLETE_Handler later unsubscribes and removes the entry.
        If (VelmeRel.Engine.RecipeProcessor.singleton().SaveResults) Then
            OutputWriters.Add(e.OutputWriter, myDAQResult)
            AddHandler e.OutputWriter.RoiOutputSaveComplete,
                       AddressOf mOutputWriter_RoiOutputSaveComplete

        End If

        ' Progress runs from 0 up to RoiCount, set below, and Engine_ROI_ANALYZED_HANDLER advances
        ' it.
        myDAQResult.ProgressBar.Value = 0
        myDAQResult.ProgressBar.Visible = True

        AddHandler myDAQResult.FormClosing, _
                   AddressOf myDAQResult_FormClosing

        AddHandler myDAQResult.OpenPhaseInSurfaceAnalysis, _
                   AddressOf myDAQResult_OpenPhaseInSurfaceAnalysis

        AddHandler myDAQResult.OpenDisplacementInSurfaceAnalysis, _
                   AddressOf myDAQResult_OpenDisplacementInSurfaceAnalysis

        ' MdiParent is assigned before Show so the window opens as an MDI child. The progress bar
        ' is then centred; for example, a 1000-wide client and a 200-wide bar give X = 400.
        myDAQResult.MdiParent = Me.MdiParent
        myDAQResult.ProgressBar.Location = New Point(CInt(myDAQResult.ClientSize.Width / 2 - myDAQResult.ProgressBar.Width / 2), _
                                            CInt(myDAQResult.ClientSize.Height / 2 - myDAQResult.ProgressBar.Height / 2))
        myDAQResult.ProgressBar.Maximum = e.RecipeResult.OnDemand.RoiCount
        ' The window stays disabled while analysis runs; Engine_ANALYSIS_END_Handler enables it
        ' again.
        myDAQResult.Enabled = False

        ' Refresh repaints immediately, so the window and its progress bar appear before analysis
        ' events arrive.
        myDAQResult.Show()
        myDAQResult.Refresh()
        myDAQResult.CommonZScaleEnabled = True
        myDAQResult.DisplacementDisplay.ShowLateralAxesInPixels = UserConfiguration.Singleton.ShowGraphAxesInPixels

        ' Adds the DisplayAll and DisplayOutOfSpec menu types to the viewer's existing context
        ' menu filter.
        myDAQResult.ROIViewer.ContextMenuFilter = myDAQResult.ROIViewer.ContextMenuFilter + Velmerel.StudioControls.Menu.Types.DisplayAll + Velmerel.StudioControls.Menu.Types.DisplayOutOfSpec

    End Sub

    ''' <summary>
    ''' Receives per-ROI progress. AutoTrack pre-processing, multi-acquisition events and a hidden
    ''' form all return before any UI work.
    ''' </summary>
    Private Sub Engine_ROI_ANALYZED(e As VelmeRel.Engine.EventRoiAnalyzed)

        If (Globals.Singleton.PreProfileTrack) Then    'don't process intermediate results for AutoTrack pre-processing acquisition
            Exit Sub

        End If

        If (e.ProfileAcqIndex > -1) Then    'during ISM acquisition - don't display progress of recipe analysis - will be done after all acquisitions done
            ' this prevents us from disposing the form visible from which we got the ROI_ANALYZED event
            Exit Sub
        End If

        If (Not Me.Visible) Then
            Exit Sub
        End If

        ' The delegate takes one parameter, hence the one-element array. Invoke blocks the calling
        ' thread until the handler has run on the UI thread.
        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.ROI_ANALYZED_delegate(AddressOf Engine_ROI_ANALYZED_HANDLER), args)

    End Sub

    Private Sub Engine_ROI_ANALYZED_HANDLER(e As VelmeRel.Engine.EventRoiAnalyzed)
        ' The window is looked up by the analyzed recipe's Id, and an Id that is no longer in
        ' ResultWindow ends the update quietly.
        Dim ResultWindowID As Guid = e.Recipe.Id
        ' possible cross thread call to form in process of being disposed, so even with most recent fix...
        ' ...see if it is not in the collection any longer and just exit the sub
        If (Not ResultWindow.ContainsKey(ResultWindowID)) Then
            Exit Sub

        End If

        With ResultWindow(ResultWindowID)
            ' For example, the 3rd of 12 regions shows "Processing Region 3 of 12" with Value 3,
            ' inside the 0..RoiCount range set at analysis start.
            .ProgressBar.Text = "Processing Region " & e.RoiCompleted & " of " & e.RoiTotal
            .ProgressBar.Value = e.RoiCompleted

        End With
    End Sub

    ''' <summary>
    ''' Filters the event before marshaling it. The ISM result collection below runs before the
    ''' visibility check, so results are recorded even while this form is hidden.
    ''' </summary>
    Private Sub Engine_ANALYSIS_END(e As VelmeRel.Engine.EventResult)

        'ANALYSIS_END event handled higher up because the resultwindow may be processing the event and doesn't know it ies allowed to dispose
        ' until it has been processed, and that would lead to a problem with an object disposed while still in use


        If (e.ProfileAcqIndex > -1) Or (mMode = ModeValue.CalibrateDAQFringeHeight) Then
            Exit Sub
        End If

        If (Globals.Singleton.PreProfileTrack) Then    'don't process intermediate results for AutoTrack pre-processing acquisition
            Exit Sub
        End If

        If (VelmeRel.Engine.RecipeProcessor.singleton.SkipRecipeAnalysis) Then
            Exit Sub

        End If

        ' With a tracker and no ROIs in the result there is nothing to finish, so the end handler
        ' returns without running.
        If (VelmeRel.Engine.RecipeProcessor.singleton().PartTracker IsNot Nothing) _
            AndAlso _
            (e.RecipeResult.OnDemand.RoiCount = 0) Then
            Exit Sub
        End If

        If (mMode = ModeValue.Standard And ((VelmeRel.Engine.AnalysisEngine.singleton().Equipment = VelmeRel.Engine.AnalysisEngine.Equipment_t.ISM) Or Globals.Singleton.SimulateISM)) Then
            ' Index 0 starts a new cycle, so the list restarts there; indexes 0, 1 and 2 then
            ' leave three entries.
            If (Me.MeasurementIndex = 0) Then ' clear out the previous results when completing a new inspection cycle
                Globals.Singleton.IsmRecipeResults.Clear()
            End If
            ' Stores a new AnalysisRecipe built from the on-demand result with CopyFilter.None.
            Globals.Singleton.IsmRecipeResults.Add(New VelmeRel.Recipe.AnalysisRecipe(e.RecipeResult.OnDemand, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.None))
        End If

        If (Not Me.Visible) Then
            Exit Sub

        End If

        ' Marshals the end processing onto the UI thread with the same one-argument pattern.
        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.ANALYSIS_END_delegate(AddressOf Engine_ANALYSIS_END_Handler), args)

    End Sub

    Private Sub Engine_ANALYSIS_END_Handler(e As VelmeRel.Engine.EventResult)

        ' The Finally block re-enables the UI and raises MeasurementCompleted on every path: a
        ' normal end, Exit Sub, a thrown exception, or a calibration failure.
        Try
            System.Windows.Forms.Application.DoEvents() ' process any Resize events prior to reparenting out of the MDI container

            ' A missing result ends processing, but the Finally block still runs.
            If e.RecipeResult Is Nothing Then Exit Sub
            Dim myDAQResult = ResultWindow(e.RecipeResult.Id)
            If (myDAQResult Is Nothing) Then
                Throw New Exception("Result window not found")
            End If


            ' override the current default, which is to save both .AMP and .AME files
            ' we only need the .AMP files to be saved from XYframe selftest image acquitions
            myDAQResult.AkxDispSaveOptions = New VelmeRel.Algorithms.AKMSaveOptions With
                {
                    .SaveAmplitude = VelmeRel.Algorithms.AKMSaveOptions.AmplitudeSaveOptions.None
                }

            ' Reverses the disabled, progress-showing state set up in
            ' Engine_ANALYSIS_START_Handler.
            myDAQResult.ProgressBar.Visible = False
            myDAQResult.Enabled = True
            myDAQResult.Focus()

            ' The number of output files the window should expect when saving is on.
            If (VelmeRel.Engine.RecipeProcessor.singleton.SaveResults) Then
                myDAQResult.FilesToSave = e.RecipeResult.OnDemand.OutputFileCount(False)
            End If

            ' Only Standard, AccuracyCheck and CalibrateFringeValue get mode-specific work; every
            ' other mode gets only the Finally cleanup.
            Select Case mMode
                Case ModeValue.Standard
                    RaiseEvent RecipeAnalyzed(Me, e.RecipeResult.OnDemand)
                    ' PWF outline colours and the gauge PWF result are used for peak-to-peak
                    ' flatness mode, ISM equipment or simulated ISM.
                    If mRecipeTool.Mode = VelmeRel.AtalasoftSupport.RecipeTool.ModeValue.Peak_to_Peak_Flatness Or
                        VelmeRel.Engine.AnalysisEngine.singleton().Equipment = VelmeRel.Engine.AnalysisEngine.Equipment_t.ISM Or
                        Globals.Singleton.SimulateISM Then
                        myDAQResult.ROIViewer.OutlineWithPWFcolors = True
                        myDAQResult.IncludeGaugePWFresult = True
                    Else
                        myDAQResult.ROIViewer.OutlineWithPWFcolors = False
                        myDAQResult.IncludeGaugePWFresult = False
                    End If

                    ' With the scanning camera initialized, each ROI whose serial number metadata
                    ' is blank gets a status image. A NaN AveragePhaseAmplitude gauge shows the
                    ' missing-part image; otherwise the code-scan-failure image is shown and the
                    ' ROI name is recorded. ROIs that have a serial number get no image.
                    If Globals.Singleton.ScanningCamera.Initialized Then
                        myDAQResult.ROIViewer.RoiImages.Clear()
                        Dim bcr As New List(Of String)

                        For Each roi As VelmeRel.Recipe.ROI In e.RecipeResult.OnDemand.Children.Where(Function(x) x.GetType Is GetType(VelmeRel.Recipe.ROI))
                            ' The serial number is read from the first intensity item's metadata
                            ' of the ROI data, which is cast to akx_phase.
                            If String.IsNullOrWhiteSpace(CType(roi.Data, VelmeRel.Algorithms.akx_phase).intensity.Item(0).metadata(VelmeRel.Algorithms.AcquisitionInfo.PropertyName.SerialNumberId).val) Then
                                If roi.CalculatedGauges.Where(Function(x As VelmeRel.Recipe.AnalysisGaugeResult) x.GaugeDef.Gauge.name = VelmeRel.Algorithms.Gauges.GaugeName.AveragePhaseAmplitude AndAlso x.Result = VelmeRel.Recipe.AnalysisGaugeResult.GaugeResult.NaN).FirstOrDefault IsNot Nothing Then
                                    myDAQResult.ROIViewer.RoiImages.Add(roi.Name, MissingPartImage)
                                Else
                                    myDAQResult.ROIViewer.RoiImages.Add(roi.Name, CodeScanFailureImage)
                                    bcr.Add(roi.Name)
                                End If
                            End If

                        Next

                        ' if code scanning failed for any ROI, save the images...
                        If bcr.Count > 0 AndAlso Globals.Singleton.LastScanResults IsNot Nothing Then

                            ' Maps each target file path to the bitmap to write there.
                            Dim imgsToSave As New Generic.Dictionary(Of String, Bitmap)

                            ' Creates a folder named by acquisition timestamp under MyDocuments;
                            ' CreateDirectory does nothing if the folder already exists.
                            Dim CodeScanFailureFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\VendorCodeScanFailures\" + e.AcquireTimestamp
                            IO.Directory.CreateDirectory(CodeScanFailureFolder)

                            ' also save the bar code reader settings...
                            ' this will be the scan settings used for the latest image being processed
                            ' (so this may be that of the previous image)
                            Globals.Singleton.ScanningCamera.ScanSettings.Save(CodeScanFailureFolder + "\Settings.akx_scan")

                            ' Only failed ROIs that have an entry in LastScanResults are saved,
                            ' using the source image of their first scan result.
                            For Each bc In bcr
                                If Globals.Singleton.LastScanResults.ContainsKey(bc) Then
                                    imgsToSave.Add(CodeScanFailureFolder + "\" + bc + ".png", Globals.Singleton.LastScanResults.Item(bc)(0).SourceImage)

                                End If
                            Next
                            ' Saving is handed to a BackgroundBitmapSaver only when at least one
                            ' image was found.
                            If imgsToSave.Keys.Count > 0 Then
                                Dim Saver = New VelmeRel.Processing.BackgroundBitmapSaver
                                Saver.SaveImages(imgsToSave)

                            End If

                        End If
                    End If

                    myDAQResult.RecipeGaugeName = String.Empty
                    myDAQResult.Recipe = e.RecipeResult.OnDemand
                    ' Takes the first ROI child whether or not it has gauges. The log line is
                    ' written only when that ROI has at least one calculated gauge, and it reports
                    ' that gauge's primary value.
                    Dim firstROIwithGauge = DirectCast(e.RecipeResult.OnDemand.Children.Where(Function(x) x.GetType Is GetType(VelmeRel.Recipe.ROI)).FirstOrDefault, VelmeRel.Recipe.ROI)
                    If firstROIwithGauge IsNot Nothing Then
                        Dim firstGauge = firstROIwithGauge.CalculatedGauges.FirstOrDefault
                        If firstGauge IsNot Nothing Then
                            VelmeRel.Algorithms.LogFile.info("SurfaceMeasurement - Engine_ANALYSIS_END_Handler", String.Concat("ROI '", firstROIwithGauge.Name, "' ", firstGauge.GaugeDef.Gauge.name, " = ", firstGauge.Value2(VelmeRel.Algorithms.Gauges.GaugeResultPropertyName.Primary).val))
                        End If
                    End If

                ' Same display as Standard mode, with the title marked as an accuracy check.
                Case ModeValue.AccuracyCheck
                    myDAQResult.Text = myDAQResult.Text & " (Accuracy Check)"
                    myDAQResult.RecipeGaugeName = String.Empty
                    myDAQResult.Recipe = e.RecipeResult.OnDemand

                ' Calibration compares the measured offset of a known block step with the block
                ' height to derive a corrected fringe value, and the user confirms the result
                ' before it is saved.
                Case ModeValue.CalibrateFringeValue
                    Dim FringeValue As Utility.Single_w_length
                    Dim grTxt As String

                    myDAQResult.RecipeGaugeName = String.Empty
                    myDAQResult.Recipe = e.RecipeResult.OnDemand
                    FringeValue = New Utility.Single_w_length(myGrating.FringeValue)
                    FringeValue.unit = Utility.units.length.mil

                    ' The first calculated gauge of the first child serves as the measured offset.
                    Dim averagePhaseAmp = e.RecipeResult.OnDemand.Children.Item(0).CalculatedGauges.Item(0)
                    If Not averagePhaseAmp.Calculated Then
                        Dim msg As String
                        ' The "mask" test ignores case; any other failure message is logged and
                        ' the user is told to see the log.
                        If averagePhaseAmp.CalculationFailedMsg.ToLower.Contains("mask") Then ' identify specific case and display simplified message
                            msg = "Calibration cannot be performed due to masked points."
                        Else
                            msg = "Calibration cannot be performed." & vbLf & "See log for details."
                            VelmeRel.Algorithms.LogFile.error("SurfaceMeasurement - Calibration Error", averagePhaseAmp.CalculationFailedMsg)
                        End If

                        ' the Average Phase amplitude calculation may have failed due to a masked point in the ROI
                        MessageBox.Show(msg, "Fringe Value Calibration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        ' Leaves the grating unchanged; the Finally block still restores the UI.
                        Exit Sub

                    End If

                    ' Calibrated = current / measured * block height, all in mils. For example,
                    ' current 1.0, measured 0.5 and block 0.45 give 0.9 mil.
                    CalibratedFringeValue = New Utility.Single_w_length(FringeValue.val / averagePhaseAmp.Value.val_as(Utility.units.length.mil) * myBlockStepHeight.val_as(Utility.units.length.mil), FringeValue.unit)
                    CalibratedFringeValue.unit = Utility.units.length.mil

                    ' The summary lines are separated with vbCr for the confirmation dialog.
                    grTxt = "Block Offset: " + myBlockStepHeight.ToString("F5")
                    grTxt = grTxt & vbCr & "Measured Offset: " & averagePhaseAmp.FormattedValue & " inches"
                    grTxt = grTxt & vbCr & "Current Fringe Value: " & FringeValue.ToString("F6")
                    grTxt = grTxt & vbCr & "Calibrated Fringe Value: " & CalibratedFringeValue.ToString("F6")

                    myDAQResult.Invalidate()
                    ' Only a Yes answer changes the grating; No keeps the current fringe value.
                    If MessageBox.Show(grTxt & vbCr & vbCr & _
                                       "Update Fringe Value?", _
                                       "Confirm Calibration Results", _
                                       MessageBoxButtons.YesNo, _
                                       MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

                        ' The order matters: the value is set, the status is shown, the id is
                        ' regenerated, and then the grating is pushed to ConfigMgr, copied into
                        ' the collection entry with the same serial number, and persisted.
                        myGrating.FringeValue = New Utility.Single_w_length(CalibratedFringeValue)
                        UpdateGratingStatusInfo()
                        myGrating.regen_id()
                        VelmeRel.Engine.ConfigMgr.singleton.Grating = myGrating ' this makes a copy of myCalibratedGrating, which we can now unlock
                        GratingCollection.Singleton()(GratingCollection.Singleton.IndexWithSerialNumber(myGrating.SerialNumber)) = New Algorithms.Grating(myGrating)        'this makes a copy of the locked object - this then becomes the "identifier" value for the ConfigMgr object
                        GratingCollection.Singleton.Save()

                    End If

            End Select
        Finally
            ' Runs on every path out of the end handler, mirroring the cleanup in the start
            ' handler's Finally block.
            annvwrImageDisplay.Enabled = True
            Me.StatusStrip1.Enabled = True
            Me.SaveFullFieldImageToolStripMenuItem.Enabled = True
            Me.Cursor = Cursors.Default
            RaiseEvent MeasurementCompleted(Me)
        End Try
    End Sub


    ''' <summary>
    ''' Ignored while the form is hidden or during a multi-acquisition profile; otherwise it is
    ''' marshaled to the UI thread.
    ''' </summary>
    Private Sub Engine_SAVE_COMPLETE(e As VelmeRel.Engine.EventResult)

        If (Not Me.Visible) Then
            Exit Sub

        End If

        If (e.ProfileAcqIndex > -1) Then    'during ISM acquisition - don't display progress of recipe analysis - will be done after all acquisitions done
            Exit Sub
        End If

        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.SAVE_COMPLETE_delegate(AddressOf Engine_SAVE_COMPLETE_Handler), args)

    End Sub

    Private Sub Engine_SAVE_COMPLETE_Handler(e As VelmeRel.Engine.EventResult)

        ' Undoes the subscription and mapping added in Engine_ANALYSIS_START_Handler when results
        ' are saved.
        RemoveHandler e.OutputWriter.RoiOutputSaveComplete, _
                      AddressOf mOutputWriter_RoiOutputSaveComplete
        OutputWriters.Remove(e.OutputWriter)

    End Sub
    Private Sub Engine_CAMERA_IMAGE(e As VelmeRel.Engine.EventCameraImage)

        If (Not Me.Visible) Then
            Exit Sub

        End If

        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.CAMERA_IMAGE_delegate(AddressOf Engine_CAMERA_IMAGE_Handler), args)

    End Sub

    ''' <summary>
    ''' Repaints the image viewer so the new camera frame is shown.
    ''' </summary>
    Private Sub Engine_CAMERA_IMAGE_Handler(e As VelmeRel.Engine.EventCameraImage)

        ' change display (an iconic image)
        annvwrImageDisplay.Refresh()

    End Sub

    Private Sub Engine_CAMERA_LIVE_ON(e As VelmeRel.Engine.EventNoData)

        If (Not Me.Visible) Then
            Exit Sub

        End If

        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.CAMERA_LIVE_ON_delegate(AddressOf Engine_CAMERA_LIVE_ON_Handler), args)

    End Sub

    Private Sub Engine_CAMERA_LIVE_ON_Handler(e As VelmeRel.Engine.EventNoData)


    End Sub

    ''' <summary>
    ''' Dropped while the form is hidden; otherwise marshaled to Engine_DAQ_IMAGE_Handler.
    ''' </summary>
    Private Sub Engine_DAQ_IMAGE(e As VelmeRel.Engine.EventImage)

        If (Not Me.Visible) Then
            Exit Sub
        End If


        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_IMAGE_delegate(AddressOf Engine_DAQ_IMAGE_Handler), args)

    End Sub

    ''' <summary>
    ''' Unlike most handlers here, this one has no visibility check, so live view can be resumed
    ''' even while the form is hidden.
    ''' </summary>
    Private Sub Engine_DAQ_RESULT(e As VelmeRel.Engine.EventResult)

        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_RESULT_delegate(AddressOf Engine_DAQ_RESULT_Handler), args)

    End Sub

    Private Sub Engine_DAQ_RESULT_Handler(e As VelmeRel.Engine.EventResult)

        ' the Live Video streaming gets moved to engine thread which decides that it should resume live video
        ' before the analysis finishes.  To avoid this, we are resuming live video here

        If (Not VelmeRel.Engine.DriverMgr.singleton.drv_camera.GrabbingContinuously) Then
            ' Live view is restarted only when the camera is not already grabbing continuously.
            StartLiveView()
        End If


    End Sub

    Private Sub Engine_DAQ_START(e As VelmeRel.Engine.EventNoData)

        If (Not Me.Visible) Then
            Exit Sub

        End If

        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.DAQ_START_delegate(AddressOf Engine_DAQ_START_Handler), args)

    End Sub

    Private Sub Engine_DAQ_START_Handler(e As VelmeRel.Engine.EventNoData)

    End Sub

    ''' <summary>
    ''' Marshaled without a visibility check, so state changes reach the handler whether or not the
    ''' form is shown.
    ''' </summary>
    Private Sub Engine_ENGINE_STATE_CHANGED(e As VelmeRel.Engine.EventEngineStateChanged)
        Dim args(0) As Object
        args(0) = e
        Me.Invoke(New VelmeRel.Engine.EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Engine_ENGINE_STATE_CHANGED_Handler), args)

    End Sub

End Class
