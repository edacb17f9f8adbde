' Reacts to analysis-engine events for the thermal profiler form. The SAVE_COMPLETE, DAQ_RESULT,
' ENGINE_STATE_CHANGED and CAMERA_IMAGE wrappers marshal onto the UI thread with Invoke, and only
' while the form is visible. Their handlers then update menus, status labels and image viewers.
' The analysis-end handler is serialized by AnalysisEndMutex and runs one of three paths: a DIC
' display path for AGEMA/FLIR equipment, a part-tracking baseline pass, or the normal
' per-acquisition display. It finishes by syncing the historical view and unloading
' per-acquisition data. Two helpers pair measured positions with baseline positions within a
' distance limit.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls
Imports VelmeRel.Algorithms.AcquisitionInfo
Imports VelmeRel.PartTracking
Imports Velmerel.StudioControls
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

    'DIC Camera special

    'Part Tracking
    'Simulated Camera

    'Recipe

    Private Sub Engine_ANALYSIS_END_Handler(ByVal e As EventResult)
        ' ProfileAcqIndex is zero-padded to four digits in the log, so index 7 appears as "0007".
        LogFile.info(Me.GetType.Name, "Engine_ANALYSIS_END_Handler Start (ProfileAcqIndex=" & e.ProfileAcqIndex.ToString("D4") & ")")
        Try
            ' Serializes overlapping analysis-end calls. The Finally block releases the mutex on
            ' every exit, including the early Returns in the part-tracking branch.
            AnalysisEndMutex.WaitOne()

            'This routine can run while processing is paused in the ProcessPTargetImages so catch up here 
            If Not Globals.Singleton.PreProfileTrack Then
                ' The saved-file counter and WorkingresultRecipe change only outside the
                ' pre-profile tracking pass, which only locates parts.
                If RecipeProcessor.singleton.SaveResults AndAlso tsslFilesSaved IsNot Nothing Then
                    tsslFilesSaved.Text = "Files Saved = " & RecipeProcessor.singleton.TotalFilesSaved
                End If
                If e.RecipeResult IsNot Nothing Then
                    ' A null result keeps the previous WorkingresultRecipe, which is what the
                    ' unload step near the end operates on.
                    WorkingresultRecipe = e.RecipeResult
                End If
            End If

            ' Counts every analysis end, including pre-profile ones. It is reset to zero when a
            ' part baseline is accepted.
            AcquisitionCounter += 1

            ' Only the Case Else branch assigns this. For AGEMA/FLIR it stays 0, so the selected
            ' ROI is never pushed to the historical view for that equipment.
            Dim ROIs As Integer
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.AGEMA, AnalysisEngine.Equipment_t.FLIR
                    If mTabsFollowProfileProgress Then
                        ' The type test is an exact match, so only objects whose runtime type is
                        ' ROI itself are found, not derived types.
                        Dim anROI As ROI = CType(
                            (From x In e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).Descendants
                                Where x.GetType Is GetType(ROI)).FirstOrDefault, ROI
                        )

                        If anROI IsNot Nothing Then ShowDicResult(anROI)

                        ' Tab pages are indexed by acquisition index, so a page must already exist
                        ' for each acquisition; a missing one throws and is logged by the Catch.
                        Dim aTabPage As TabPage = TabControl1.TabPages(e.ProfileAcqIndex)
                        aTabPage.Controls.Clear()
                        ' tabOutputs is attached only to the last tab, and only when this
                        ' acquisition has an ROI. A WinForms control has one parent, so adding it
                        ' here removes it from the earlier tab.
                        If TabControl1.TabCount = (e.ProfileAcqIndex + 1) Then
                            If (From x In e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).Descendants
                                Where x.GetType Is GetType(ROI)).Count > 0 Then
                                aTabPage.Controls.Add(tabOutputs)
                            End If
                        End If
                    End If

                    TabControl1.Enabled = True

                Case Else
                    If PartTrackingAvailable AndAlso Globals.Singleton.PartTrackingForm.PartTrackingEnabled Then
                        If Globals.Singleton.PartTrackingForm.RetainAcquiredTargetImages Then
                            ' The phase object wraps the full-field intensity frames; the image
                            ' name is taken from metadata on the first frame.
                            Dim aPhase As New akx_phase
                            aPhase.intensity = e.Intensity_FullField
                            Dim anImageName As String
                            If Globals.Singleton.PreProfileTrack Then
                                ' Pre-profile images are named by acquisition timestamp, most
                                ' recent run name and " Pre Profile".
                                anImageName = CType(aPhase.intensity(0), Matrix16).metadata(PropertyName.AcquireTimestamp).val & " " &
                                UserConfiguration.Singleton.RecentProfileRunName(0) & " Pre Profile"
                            Else
                                ' Profile images are named by runtime in whole seconds, padded to
                                ' five digits, plus the temperature. For example, runtime 42.6 and
                                ' temperature 180 give "00043s(180)".
                                anImageName = CInt(CType(aPhase.intensity(0), Matrix16).metadata(PropertyName.ProfileRuntime).val).ToString("D5") & "s" &
                                                    "(" & CType(aPhase.intensity(0), Matrix16).metadata(PropertyName.TemperatureReading).val & ")"
                            End If
                            Globals.Singleton.PartTrackingForm.AddTarget(aPhase.brightness, anImageName, String.Empty)
                        End If

                        ' The flag is cleared before the operator is asked, so the next analysis
                        ' end takes the normal path whatever the answer.
                        If Globals.Singleton.PreProfileTrack Then
                            'Here a target was identified or not, 
                            'Now inform the operator and allow them the opportunity to adjust the location, delete erroneous positions etc 
                            Globals.Singleton.PreProfileTrack = False
                            ' Parts are ROIs in the on-demand recipe whose parent is named
                            ' "Tracked Parts".
                            Dim aPartsList As List(Of AnalysisRecipeBase) = (From x In e.RecipeResult.OnDemand.Descendants Where
                                     (x.GetType Is GetType(ROI)) AndAlso (x.Parent.Name = "Tracked Parts")).ToList
                            Dim NumberOfParts As Integer = aPartsList.Count
                            ' With no parts found, the operator is told and the part-tracking form
                            ' is re-enabled. Return still passes through Finally, so the mutex is
                            ' released.
                            If NumberOfParts = 0 Then
                                MessageBox.Show("No parts found.", "Part Tracking Baseline Arrangement", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Globals.Singleton.PartTrackingForm.FunctionalityEnabled = True
                                Return
                            End If


                            'Display the results with the corners and locations
                            e.RecipeResult.OnDemand.SourceSize = DriverMgr.singleton.drv_camera.resolution 'Required for the correct sizing of the Corners
                            Globals.Singleton.ROIViewer.SetRecipe(e.RecipeResult.OnDemand, True)
                            ' Builds the prompt with a plural suffix: 1 gives "1 part found.
                            ' Continue?", 3 gives "3 parts found. Continue?".
                            Dim aMessage As String = NumberOfParts & " part"
                            If NumberOfParts > 1 Then
                                aMessage &= "s"
                            End If
                            aMessage &= " found. Continue?"

                            Dim result As DialogResult = MessageBox.Show(aMessage, "Part Tracking Baseline Arrangement", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                            If result = DialogResult.Yes Then
                                'Create a Profile List which has the same number of occurrences with one Name. 

                                'Collect the Single Part Analysis Results
                                Dim ScanResults As New List(Of Occurrence)
                                ' The tracker's first instance count is set to the number of parts
                                ' the operator just accepted.
                                Globals.Singleton.PartTrackingForm.PartTracker.NumberOfInstances(0) = NumberOfParts
                                For Each aPart As ROI In aPartsList
                                    ScanResults.Add(New Occurrence(aPart.Occurrence))
                                Next
                                ' aPartsList is known to be non-empty here, so the first part's
                                ' name is a valid initial selection for later displays.
                                mSelectedROI = ScanResults.Item(0).Name
                                AcquisitionCounter = 0

                                TabDisplaySaveImageToolStripMenuItem.Visible = False

                                'Save the Baseline Occurrence in the Recipe 
                                RecipeProcessor.singleton.BaselineOccurrence.Clear()
                                ' The baseline is replaced, not appended to, so a rerun does not
                                ' accumulate stale parts.
                                RecipeProcessor.singleton.BaselineOccurrence.AddRange(ScanResults)
                                RecipeProcessor.singleton.SaveResults = True 'We want to save the results from the actual scanning through the parts
                                RecipeProcessor.singleton.SkipRecipeAnalysis = False 'Run the "SinglePart Recipe"

                                'Used in PopulateSaveTable 
                                Dim ProfileStartTimestamp As String = Now.ToString("yyyyMMddTHHmmss")
                                ' Every "<ProfileStartTimestamp>" placeholder, in any letter case,
                                ' is replaced with a 15-character yyyyMMddTHHmmss stamp. Once
                                ' replaced, the placeholder is gone, so later passes keep this
                                ' stamp in the stored paths.
                                RecipeProcessor.singleton.SavePath = Regex.Replace(RecipeProcessor.singleton.SavePath, "<ProfileStartTimestamp>", ProfileStartTimestamp, RegexOptions.IgnoreCase)
                                RecipeProcessor.singleton.ManualSavePath = Regex.Replace(RecipeProcessor.singleton.ManualSavePath, "<ProfileStartTimestamp>", ProfileStartTimestamp, RegexOptions.IgnoreCase)

                                ConfigureTableColumnVisibility()

                                ' Manual mode starts with start_manual and sets the manual
                                ' controls to their StartProfile state; otherwise the automatic
                                ' profile starts.
                                If tsmiManualMode.Checked Then
                                    ThermalProfiler.singleton.start_manual()
                                    myManualProfileControls.SetState(ManualProfileControls.StartStopProfileValue.StartProfile)
                                Else
                                    ThermalProfiler.singleton.start()
                                End If

                                tsslOutputPath.Text = String.Empty
                                tsslOutputPath.Tag = Nothing
                            Else
                                ' Declining leaves the baseline and save settings unchanged and
                                ' hands control back to the part-tracking form.
                                Globals.Singleton.PartTrackingForm.FunctionalityEnabled = True
                            End If

                            ' The pre-profile pass skips the tab, historical and unload steps
                            ' below whichever answer was given.
                            Return
                        End If
                    End If

                    ' The ROI count for this acquisition decides later whether the historical view
                    ' gets the selected ROI.
                    ROIs = (From x In e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).Descendants
                                Where x.GetType Is GetType(ROI)).Count

                    ' Displays the result when tabs follow progress, or when this is the first
                    ' acquisition and its tab is selected. Or/And evaluate both sides, which is
                    ' harmless here.
                    If mTabsFollowProfileProgress Or
                                     (e.ProfileAcqIndex = 0 And TabControl1.SelectedIndex = e.ProfileAcqIndex) Then
                        ' The previously selected ROI is preferred, matched by SameAlphaNumeric on
                        ' its name within the recipe. It is then looked up again by full name
                        ' through RoiFromFullName.
                        If Not String.IsNullOrWhiteSpace(mSelectedROI) Then
                            Dim anROI As ROI = CType(
                            (From x In e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).Descendants
                                Where x.GetType Is GetType(ROI) AndAlso
                                                x.FullNameWithinRecipe.SameAlphaNumeric(mSelectedROI)).FirstOrDefault, ROI
                            )
                            If anROI IsNot Nothing Then
                                ShowPhaseAndDisplacement(e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).RoiFromFullName(anROI.FullName))
                                ' Jumps past the fallback so the first-ROI choice cannot override
                                ' a found selection.
                                GoTo LabelForSetAnlysRecipe
                            End If
                        End If

                        Dim aROI As ROI = CType(
                        (From x In e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).Descendants
                                Where x.GetType Is GetType(ROI)).FirstOrDefault, ROI)
                        ' With no ROI in this acquisition, tab population is skipped and only the
                        ' historical view is synced.
                        If aROI Is Nothing Then
                            GoTo LabelForSkip
                        Else 'If the Selection is not found 
                            ' If the selection is missing, the first ROI is used and remembered,
                            ' so later acquisitions keep showing it.
                            mSelectedROI = aROI.FullNameWithinRecipe
                            ShowPhaseAndDisplacement(aROI)
                        End If
LabelForSetAnlysRecipe:
                        Dim aTabPage As TabPage = TabControl1.TabPages(e.ProfileAcqIndex)
                        aTabPage.Controls.Clear()
                        aTabPage.Controls.Add(tabOutputs)
                    End If

LabelForSkip:

                    'Make Sure That the Historical Image View Control is in sync
                    HistoricalCameraView.SetRecipe(e.RecipeResult.ProfileAcq(e.ProfileAcqIndex), True)
            End Select

            ' The historical tab is added once, on the first acquisition, and labelled after the
            ' first results tab.
            If e.ProfileAcqIndex = 0 AndAlso Not tabRecipeCameraView.TabPages.Contains(tabpageHistorical) Then
                tabpageHistorical.Text = "Historical - " & TabControl1.TabPages.Item(0).Text
                tabRecipeCameraView.TabPages.Add(tabpageHistorical)
            End If

            ' In Scan mode the ROI viewer receives the full list of per-acquisition results.
            If mRecipeTool.Mode = RecipeTool.ModeValue.Scan Then
                Globals.Singleton.ROIViewer.SetAnalysisResultList(e.RecipeResult.ProfileAcq, False)
            End If

            If mTabsFollowProfileProgress Then
                ' While following progress, the historical label tracks the newest tab.
                tabpageHistorical.Text = "Historical - " & TabControl1.TabPages.Item(TabControl1.TabCount - 1).Text
                If ROIs > 0 Then HistoricalCameraView.SelectedROI = mSelectedROI
            Else

                LogFile.info(Me.GetType.Name & "-" & System.Reflection.MethodBase.GetCurrentMethod().Name, "Unloading data for ProfileAcq recipe (" & e.ProfileAcqIndex & ")...")
                ' When not following progress, this acquisition's stored data is unloaded from
                ' WorkingresultRecipe after display. That recipe must therefore hold an entry at
                ' this index.
                WorkingresultRecipe.ProfileAcq(e.ProfileAcqIndex).UnloadData(True)
                LogFile.info(Me.GetType.Name & "-" & System.Reflection.MethodBase.GetCurrentMethod().Name, "Unloading data for ProfileAcq recipe (" & e.ProfileAcqIndex & ")...done")
            End If
            TabControl1.Enabled = True
            tabRecipeCameraView.Enabled = True

            ' With no equipment and a simulated camera, each finished analysis queues the next
            ' simulated image, which gives a continuous loop.
            If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.NONE And DriverMgr.singleton.drv_camera.Model.ToLower.Contains("simulated") Then
                LoadNextSimulatedImage()
            End If

        Catch ex As Exception
            ' Exceptions are logged with message and stack trace and not rethrown, so the end log
            ' line is still written.
            LogFile.error(Me.GetType.Name, "Engine_ANALYSIS_END_Handler (ProfileAcqIndex=" & e.ProfileAcqIndex.ToString("D4") & ")" & vbCr & "ErrorMessage: " & ex.Message & vbCr & "StackTrace: " & ex.StackTrace.ToString)
        Finally
            AnalysisEndMutex.ReleaseMutex()
            ' A full garbage collection is forced after every analysis end.
            GC.Collect()
        End Try
        LogFile.info(Me.GetType.Name, "Engine_ANALYSIS_END_Handler End (ProfileAcqIndex=" & e.ProfileAcqIndex.ToString("D4") & ")")
    End Sub


    Private Sub Engine_SAVE_COMPLETE(ByVal e As EventResult)
        ' Events raised while the form is hidden are dropped. Invoke blocks the raising thread
        ' until the handler finishes on the UI thread.
        If Visible Then
            Invoke(New EventMgr.SAVE_COMPLETE_delegate(AddressOf Engine_SAVE_COMPLETE_Handler), {e})
        End If
    End Sub

    Private Sub Engine_SAVE_COMPLETE_Handler(ByVal e As EventResult)
        ' Detaches the form's RoiOutputSaveComplete handler from the writer once its save is
        ' complete.
        RemoveHandler e.OutputWriter.RoiOutputSaveComplete, AddressOf mOutputWriter_RoiOutputSaveComplete
    End Sub

    Private Sub LoadNextSimulatedImage()
        'Automatic Looping Snapshot Implementation
        SimulatedAcquisitionCount += 1
        ' Wraps the index: with three images the sequence runs 1, 2, 0, 1, and so on.
        If SimulatedAcquisitionCount > SimulatedCameraImage.Length - 1 Then
            SimulatedAcquisitionCount = 0
        End If
        ' Needs an open form registered under the name "frmMain".
        CType(Application.OpenForms("frmMain"), frmMain).LoadSimulatedCameraImage(SimulatedCameraImage(SimulatedAcquisitionCount), True)
    End Sub


    ''' <summary>
    ''' Greedy pairing: each result, in order, takes the first unused baseline entry whose first
    ''' corner lies within AllowableDistance by Misc.Distance. Matches are copies that carry the
    ''' baseline name; unmatched results are dropped, and the output order follows PTresult.
    ''' </summary>
    Private Function FindBaselineOccurrences(ByVal Baseline As List(Of Occurrence), ByVal PTresult As List(Of Occurrence), ByVal AllowableDistance As Integer) As List(Of Occurrence)
        Dim aResultOccurrences As New List(Of Occurrence)
        Dim i, j As Integer
        ' Holds baseline indices already paired, so no baseline name is given to two results.
        Dim CandidateMatched As New List(Of Integer)
        For i = 0 To PTresult.Count - 1
            For j = 0 To Baseline.Count - 1
                If Not CandidateMatched.Contains(j) Then
                    If Misc.Distance(Baseline(j).Corners(0), PTresult(i).Corners(0)) <= AllowableDistance Then
                        aResultOccurrences.Add(New Occurrence(PTresult(i)))
                        aResultOccurrences(aResultOccurrences.Count - 1).Name = Baseline(j).Name
                        CandidateMatched.Add(j)
                        Exit For
                    End If
                End If
            Next
        Next
        Return aResultOccurrences
    End Function

    'For Each PTResult location find a match in the Baseline Info and return the index
    Private Function FindResultIndicies(ByVal BaselineInfo As List(Of LocationAndName), ByVal Candidate As List(Of PointF), ByVal AllowableDistance As Integer) As List(Of Integer)
        ' Each candidate starts at -1, meaning no match, so the list always lines up with
        ' Candidate by position.
        Dim aResultIndicies As New List(Of Integer)
        Dim i, j As Integer
        Dim Success As Boolean
        For i = 0 To Candidate.Count - 1
            aResultIndicies.Add(-1)
        Next

        For i = 0 To Candidate.Count - 1
            For j = 0 To BaselineInfo.Count - 1
                ' A baseline index already assigned to an earlier candidate is skipped.
                If Not aResultIndicies.Contains(j) Then
                    If Misc.Distance(BaselineInfo(j).Location, Candidate(i)) <= AllowableDistance Then
                        aResultIndicies(i) = j
                        Success = True
                        Exit For
                    End If
                End If
            Next
        Next
        ' The list is cleared only when no candidate matched. For example, three candidates where
        ' only the second matches baseline 4 return {-1, 4, -1}, but zero matches return an empty
        ' list.
        If Not Success Then
            aResultIndicies.Clear()
        End If
        Return aResultIndicies
    End Function


#Region "DAQ_RESULT"

    Private Sub Engine_DAQ_RESULT(ByVal e As EventResult)
        If Visible Then
            Invoke(New EventMgr.DAQ_RESULT_delegate(AddressOf Engine_DAQ_RESULT_Handler), {e})
        End If
    End Sub

    Private Sub Engine_DAQ_RESULT_Handler(ByVal e As EventResult)
        ' The error band is enabled only when its label lacks "per profile" and the control
        ' criterion is PID_AUTO_SFIV.
        If Not tsslErrorBand.Text.ToLower.Contains("per profile") And UserConfiguration.Singleton.ControlCriteria = ThermalProfiler.ControlCriteria_t.PID_AUTO_SFIV Then
            tsslErrorBand.Enabled = True
        End If
        PauseResumeToolStripMenuItem.Enabled = True
        ' The power limit label is enabled only when it exists and its text lacks "per profile".
        If tsslPowerOutputLimit IsNot Nothing AndAlso Not tsslPowerOutputLimit.Text.ToLower.Contains("per profile") Then
            tsslPowerOutputLimit.Enabled = True
        End If
    End Sub
#End Region

    Private Sub Engine_ENGINE_STATE_CHANGED(ByVal e As EventEngineStateChanged)
        If Visible Then
            Invoke(New EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Engine_ENGINE_STATE_CHANGED_Handler), {e})
        End If
    End Sub

    Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As EventEngineStateChanged)

        ' Only the Ready state enables the run menus. Part-tracking and manual controls follow the
        ' same state only when part tracking is available or manual mode is checked.
        If e.state = AnalysisEngine.State_t.Ready Then
            StartStopToolStripMenuItem.Enabled = True
            PauseResumeToolStripMenuItem.Enabled = True
            ShowLegendToolStripMenuItem.Enabled = True
            If PartTrackingAvailable Then Globals.Singleton.PartTrackingForm.ControlsEnabled = True
            If tsmiManualMode.Checked Then myManualProfileControls.ControlsEnabled = True
        Else
            StartStopToolStripMenuItem.Enabled = False
            PauseResumeToolStripMenuItem.Enabled = False
            ShowLegendToolStripMenuItem.Enabled = False
            If PartTrackingAvailable Then Globals.Singleton.PartTrackingForm.ControlsEnabled = False
            If tsmiManualMode.Checked Then myManualProfileControls.ControlsEnabled = False
        End If
    End Sub

    Private Sub Engine_CAMERA_IMAGE(ByVal e As EventCameraImage)
        If Visible Then
            Invoke(New EventMgr.CAMERA_IMAGE_delegate(AddressOf Engine_CAMERA_IMAGE_Handler), {e})
        End If
    End Sub

    Private Sub Engine_CAMERA_IMAGE_Handler(ByVal e As EventCameraImage)

        ' Without DIC viewers only the single ROI viewer is refreshed; otherwise each present DIC
        ' group refreshes its pair of annotate viewers.
        If annvwrDicLeftImage Is Nothing AndAlso annvwrDicFrontImage Is Nothing Then
            Globals.Singleton.ROIViewer.Refresh()
        Else
            'Else we are working with dual cameras, DIC
            If annvwrDicLeftImage IsNot Nothing Then
                Globals.Singleton.AnnotateViewer1.Refresh()
                Globals.Singleton.AnnotateViewer2.Refresh()
            End If
            If annvwrDicFrontImage IsNot Nothing Then
                Globals.Singleton.AnnotateViewer3.Refresh()
                Globals.Singleton.AnnotateViewer4.Refresh()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Shows the DIC frames from an ROI whose Data is an akx_phase. Left/LeftRight fill the left
    ''' and right viewers from frames 0 and 1, and the front and back viewers use frames 0 and 1, or
    ''' 2 and 3 for LeftRight.
    ''' </summary>
    Private Sub ShowDicResult(ByRef anROI As ROI)
        Dim aFirstBmp As Bitmap
        Dim aSecondBmp As Bitmap
        Dim Offset As Integer
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left Or
           DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRight Then
            aFirstBmp = CType(CType(anROI.Data, akx_phase).intensity(0), Matrix16).make_bitmap
            SyncLock aFirstBmp
                CType(annvwrDicLeftImage, WorkspaceViewer).Image = AtalaImage.FromBitmap(aFirstBmp)
            End SyncLock

            aSecondBmp = CType(CType(anROI.Data, akx_phase).intensity(1), Matrix16).make_bitmap
            SyncLock aSecondBmp
                CType(annvwrDicRightImage, WorkspaceViewer).Image = AtalaImage.FromBitmap(aSecondBmp)
            End SyncLock
        End If

        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Front Or
           DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRight Then

            If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRight Then
                ' With both groups, frames 0 and 1 belong to left/right, so front/back starts at
                ' frame 2; a Front-only group starts at frame 0.
                Offset = 2
            Else
                Offset = 0
            End If

            aFirstBmp = CType(CType(anROI.Data, akx_phase).intensity(0 + Offset), Matrix16).make_bitmap
            SyncLock aFirstBmp
                CType(annvwrDicFrontImage, WorkspaceViewer).Image = AtalaImage.FromBitmap(aFirstBmp)
            End SyncLock

            aSecondBmp = CType(CType(anROI.Data, akx_phase).intensity(1 + Offset), Matrix16).make_bitmap
            SyncLock aSecondBmp
                CType(annvwrDicBackImage, WorkspaceViewer).Image = AtalaImage.FromBitmap(aSecondBmp)
            End SyncLock
        End If
    End Sub

End Class
