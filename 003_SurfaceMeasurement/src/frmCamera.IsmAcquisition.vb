' Starts one camera measurement for the form and branches on the current mode. Standard mode
' copies the active recipe for one profile acquisition and sets up its per-acquisition outputs,
' save conditions, save paths, metadata and exposure. The two calibration modes build a one-ROI
' step-height recipe from the upper and lower calibration plane bounds. Any other mode starts a
' fringe-height calibration instead. Every path hands its recipe, or Nothing, to the shared
' RecipeProcessor before the AnalysisEngine command runs. Controls are disabled first and turned
' back on only in the exception handler.
Option Explicit On
Option Strict On

Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Filters
Imports VelmeRel.Algorithms.Gauges
Imports VelmeRel.Algorithms.ImageResizing
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.AtalasoftSupport.Annotation
Imports VelmeRel.Controls.VB
Imports VelmeRel.Engine
Imports VelmeRel.Engine.CustomEventArgs
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Modbus
Imports VelmeRel.MotionSystems
Imports VelmeRel.MotionSystems.Instrument
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports Velmerel.StudioControls
Imports Atalasoft.Annotate
Imports Atalasoft.dotImage.Lib
Imports Peak.Can.Basic
Imports Point = System.Drawing.Point
Imports Resolution = VelmeRel.Algorithms.NormalizedRectangle.Resolution
Imports SizeF = System.Drawing.SizeF
Imports TrackbarControls

Partial Public Class frmCamera
    Inherits Form

#Region "methods"

    ''' <summary>
    ''' Prepares and starts one acquisition for the profile acquisition at AkxRecipeProfileAcqIndex.
    ''' In Standard mode that index selects both ProfileAcq and the per-measurement camera exposure
    ''' count. Shared state goes to RecipeProcessor, ConfigMgr and UserConfiguration singletons, so
    ''' it must run on the UI thread with the recipe tool already holding the recipe to measure.
    ''' </summary>
    Public Sub IsmAcquire(ByVal AkxRecipeProfileAcqIndex As Integer)
        ' The pin check runs only under local control with an initialized PLC. If the PLC is not
        ' initialized, or the instrument is remote controlled, acquisition goes ahead whatever the
        ' pin state is.
        If Not Globals.Singleton.IsmRemoteControlled AndAlso Globals.Singleton.Ism_Plc.Initialized AndAlso (Not Globals.Singleton.Ism_Plc.PinState = VelmeRel.MotionSystems.Gantry.pin_state_t.Down) Then
            MessageBox.Show("Cannot acquire due to extended pins.", "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Set before the Try, so the index is stored even if the steps below throw.
        MeasurementIndex = AkxRecipeProfileAcqIndex

        ' Any exception from the preparation steps ends in the Catch below. The engine's own
        ' failure is handled separately inside, by closing the application.
        Try
            'disable menu items that may modify the source data
            RaiseEvent BeginAcquisition(Me, mMode)
            ' The status strip, image viewer and full-field save item stay disabled from here on.
            ' Within this method only the Catch turns them back on.
            StatusStrip1.Enabled = False
            annvwrImageDisplay.Enabled = False
            SaveFullFieldImageToolStripMenuItem.Enabled = False

            'Update stuff in preparation of acquisitions
            Select Case mMode
                ' The three recipe-driven modes share the cursor, tracked-parts reset, metadata
                ' clearing and cmdAcquire call. Only the way the recipe is built differs between
                ' them.
                Case ModeValue.Standard, ModeValue.CalibrateFringeValue, ModeValue.AccuracyCheck
                    Cursor = Cursors.WaitCursor

                    ' Removes the previous measurement's tracked-part annotations and unlocks the
                    ' layer so the new results can be drawn on it.
                    If (Not TrackedPartsLayer Is Nothing) Then
                        TrackedPartsLayer.Items.Clear()
                        TrackedPartsLayer.Security.Unlock()
                    End If

                    Select Case mMode
                        Case ModeValue.Standard 'Standard acquisition from Ism.  
                            'Configure the recipe for the new scan data
                            If (UserConfiguration.Singleton.CloseAllWindowsOnAcquire) Then
                                Me.CloseAllSiblings(True)
                            End If

                            ' The timestamp is created only when none is stored, so later
                            ' acquisitions reuse it in the save path and filename until something
                            ' else clears it. The format is a compact sortable form: four-digit
                            ' year, month, day, a literal T, then 24-hour hour, minute and second.
                            If String.IsNullOrWhiteSpace(Globals.Singleton.InspectionTimestamp) Then
                                Globals.Singleton.InspectionTimestamp = Now.ToString("yyyyMMddTHHmmss")
                            End If
                            ' Pushes the editor's current state into mRecipeTool.Recipe before it
                            ' is copied on the next lines, so the copy reflects unsaved edits.
                            mRecipeTool.UpdateRecipe()
                            ' Resets the processor's part-tracking and baseline state, which would
                            ' otherwise carry over from the previous run.
                            RecipeProcessor.singleton.TrackedPartsGroup = String.Empty
                            RecipeProcessor.singleton.BaselineOccurrence.Clear()
                            RecipeProcessor.singleton.SkipRecipeAnalysis = False
                            RecipeProcessor.singleton.PartTracker = Nothing
                            ' Works on a copy of the recipe, so the renaming and output-config
                            ' edits below do not alter the recipe held by the recipe tool.
                            ' OnDemand is rebuilt from just the selected profile acquisition, and
                            ' the index must be valid for ProfileAcq.
                            Dim akxRecipe As New akx_recipe(mRecipeTool.Recipe, AnalysisRecipeBase.CopyFilter.AllInstances)
                            akxRecipe.OnDemand = New AnalysisRecipe(akxRecipe.ProfileAcq(AkxRecipeProfileAcqIndex), AnalysisRecipeBase.CopyFilter.AllInstances)

                            Dim ChuckRefSubtractFilter As SubtractReferenceFilter
                            ' The chuck handling depends on an exact match of the profile
                            ' acquisition name "Vacuum On". Any other name leaves the vacuum
                            ' untouched and the filter Nothing.
                            If (akxRecipe.ProfileAcq(AkxRecipeProfileAcqIndex).Name = "Vacuum On") Then
                                If Globals.Singleton.Ism_Plc.Initialized Then
                                    Globals.Singleton.Ism_Plc.Vacuum(True, False)
                                End If
                                If (Not Globals.Singleton.CurrentIsmSettings.ChuckReferenceData Is Nothing) Then
                                    ' The same filter instance is shared by every ROI below. It
                                    ' subtracts the stored chuck reference displacement, and
                                    ' upsamples the reference when its size differs from the
                                    ' measured data.
                                    ChuckRefSubtractFilter = New SubtractReferenceFilter(Globals.Singleton.CurrentIsmSettings.ChuckReferenceData.disp)
                                    ChuckRefSubtractFilter.SizeMismatchPolicy = SubtractReferenceFilter.SizeMismatchOption.ResizeUpsample
                                End If
                            End If


                            For Each currentRoi As ROI In akxRecipe.OnDemand.Children
                                ' Appends the profile acquisition name so results from different
                                ' acquisitions stay distinct. For example, an ROI "Edge" under
                                ' "Vacuum On" becomes "Edge Vacuum On".
                                currentRoi.Name = $"{currentRoi.Name} {akxRecipe.ProfileAcq(AkxRecipeProfileAcqIndex).Name}"
                                If (Not ChuckRefSubtractFilter Is Nothing) Then
                                    currentRoi.LocalDisplacementFilters.Add(ChuckRefSubtractFilter)
                                End If
                            Next
                            ' A phase layout entry is added only when the recipe has none, so the
                            ' recipe ends up with exactly one entry of this type when it had none,
                            ' and keeps its own otherwise.
                            If akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigPhaseLayout)).Count = 0 Then
                                'Always save phase data
                                Dim phaseLayout = New OutputConfigPhaseLayout
                                phaseLayout.SaveCondition.Add(ConditionList.Never)
                                akxRecipe.OnDemand.LocalOutputConfig.Add(phaseLayout)
                            End If
                            ' The same rule applies to the displacement layout: one is added with
                            ' the Never condition only when the recipe lacks one.
                            If akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigDisplacementLayout)).Count = 0 Then
                                'Always save disp data
                                Dim displayLayout = New OutputConfigDisplacementLayout
                                displayLayout.SaveCondition.Add(ConditionList.Never)
                                akxRecipe.OnDemand.LocalOutputConfig.Add(displayLayout)
                            End If

                            ' Recipe report entries coming from the stored recipe are dropped. A
                            ' report is added back further down only when the user's report
                            ' settings ask for one.
                            Dim locaAcqConfigOutputs = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigRecipeReport)).ToList
                            If Not locaAcqConfigOutputs Is Nothing AndAlso locaAcqConfigOutputs.Count > 0 Then
                                For Each ReportConfig In locaAcqConfigOutputs
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(ReportConfig)
                                Next
                            End If

                            ' The recipe's own phase and displacement file outputs are removed.
                            ' The autosave file type chosen by the user may then add one of them
                            ' back.
                            Dim acqConfigAkxPhase = DirectCast(akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigAkxPhase)).FirstOrDefault, OutputConfigAkxPhase)
                            If (Not acqConfigAkxPhase Is Nothing) Then
                                akxRecipe.OnDemand.LocalOutputConfig.Remove(acqConfigAkxPhase)
                            End If

                            Dim AcqConfigAkxDisp = DirectCast(akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigAkxDisp)).FirstOrDefault, OutputConfigAkxDisp)
                            If (Not AcqConfigAkxDisp Is Nothing) Then
                                akxRecipe.OnDemand.LocalOutputConfig.Remove(AcqConfigAkxDisp)
                            End If


                            ' Autosave comes from the user configuration, not from the recipe.
                            ' When it is off, none of the output rewriting in the block below
                            ' happens.
                            RecipeProcessor.singleton.SaveResults = UserConfiguration.Singleton.OnDemandAutosaveEnabled

                            If (UserConfiguration.Singleton.OnDemandAutosaveEnabled) Then
                                'Apply the save conditions
                                Dim filterConditions = New ConditionList(ConditionListType.And)
                                ' Maps the chosen file-saving mode to result conditions. For
                                ' example, OnWarningOrFailResult adds Fail and Warning. NeverSave
                                ' adds a Never condition, and an unlisted value adds nothing.
                                If (mRecipeTool.Mode = RecipeTool.ModeValue.SingleRun) Then
                                    Select Case UserConfiguration.Singleton.RtaSettings.SaveFileSettings
                                        Case RecipeTool.FileSavingModeValue.NeverSave
                                            filterConditions.Add(New Condition(ConditionType.Never))
                                        Case RecipeTool.FileSavingModeValue.OnPassResult
                                            filterConditions.Add(New Condition(ConditionType.Pass))
                                        Case RecipeTool.FileSavingModeValue.OnFailResult
                                            filterConditions.Add(New Condition(ConditionType.Fail))
                                        Case RecipeTool.FileSavingModeValue.OnPassOrFailResult
                                            filterConditions.Add(New Condition(ConditionType.Fail))
                                            filterConditions.Add(New Condition(ConditionType.Pass))
                                        Case RecipeTool.FileSavingModeValue.OnWarningResult
                                            filterConditions.Add(New Condition(ConditionType.Warning))
                                        Case RecipeTool.FileSavingModeValue.OnWarningOrFailResult
                                            filterConditions.Add(New Condition(ConditionType.Fail))
                                            filterConditions.Add(New Condition(ConditionType.Warning))
                                        Case RecipeTool.FileSavingModeValue.OnPassOrFailOrWarningResult
                                            filterConditions.Add(New Condition(ConditionType.Fail))
                                            filterConditions.Add(New Condition(ConditionType.Warning))
                                            filterConditions.Add(New Condition(ConditionType.Pass))
                                        Case Else
                                    End Select
                                End If

                                'Save data
                                If (UserConfiguration.Singleton.OnDemandAutosaveFiletype.HasValue) Then
                                    ' The active-data setting adds an AkxPhase output and the
                                    ' delta-data setting adds an AkxDisp output. Any other value,
                                    ' or no value at all, adds neither file.
                                    Select Case UserConfiguration.Singleton.OnDemandAutosaveFiletype.Value
                                        Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.ActiveData
                                            Dim config = New OutputConfigAkxPhase
                                            ' The shared condition list is attached only when it
                                            ' holds something. The same list instance is attached
                                            ' to every output added in this block.
                                            If filterConditions.Conditions.Count > 0 Then
                                                config.SaveCondition.Add(filterConditions)
                                            End If
                                            akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                        Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.DeltaData
                                            Dim config = New OutputConfigAkxDisp
                                            If filterConditions.Conditions.Count > 0 Then
                                                config.SaveCondition.Add(filterConditions)
                                            End If
                                            akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                        Case Else
                                    End Select
                                End If

                                'Save Image(s) as configured
                                Dim locaAcqConfig = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigSurfaceImage)).FirstOrDefault
                                If (Not locaAcqConfig Is Nothing) Then
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(locaAcqConfig)
                                End If
                                If UserConfiguration.Singleton.ImageFilesToSave.SurfaceImage Then
                                    Dim config = New OutputConfigSurfaceImage
                                    If filterConditions.Conditions.Count > 0 Then
                                        config.SaveCondition.Add(filterConditions)
                                    End If
                                    akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                End If

                                locaAcqConfig = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigPhaseImage)).FirstOrDefault
                                If (Not locaAcqConfig Is Nothing) Then
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(locaAcqConfig)
                                End If
                                If UserConfiguration.Singleton.ImageFilesToSave.PhaseImage Then
                                    Dim config = New OutputConfigPhaseImage
                                    If filterConditions.Conditions.Count > 0 Then
                                        config.SaveCondition.Add(filterConditions)
                                    End If
                                    akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                End If

                                locaAcqConfig = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigDisplacementImage)).FirstOrDefault
                                If (Not locaAcqConfig Is Nothing) Then
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(locaAcqConfig)
                                End If
                                If UserConfiguration.Singleton.ImageFilesToSave.DisplacementImage Then
                                    Dim config = New OutputConfigDisplacementImage
                                    If filterConditions.Conditions.Count > 0 Then
                                        config.SaveCondition.Add(filterConditions)
                                    End If
                                    akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                End If

                                locaAcqConfig = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigSurfaceGraph)).FirstOrDefault
                                If (Not locaAcqConfig Is Nothing) Then
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(locaAcqConfig)
                                End If

                                ' The surface graph is also produced in single-run mode when
                                ' report content is selected, even if the 3D graph image flag is
                                ' off.
                                If UserConfiguration.Singleton.ImageFilesToSave._3dGraphImage Or (mRecipeTool.Mode = RecipeTool.ModeValue.SingleRun And UserConfiguration.Singleton.RtaSettings.ReportContent <> OutputConfigRecipeReport.ContentValue.None) Then
                                    Dim config = New OutputConfigSurfaceGraph
                                    If filterConditions.Conditions.Count > 0 Then
                                        config.SaveCondition.Add(filterConditions)
                                    End If
                                    ' The title uses a real line feed between the timestamp and
                                    ' ROI name placeholders.
                                    config.TitleTemplate = "<AcquireTimestamp>" & ControlChars.Lf & "<RoiName>"

                                    Dim GaugeDescletTemplate As String
                                    Dim gaugeList As List(Of AnalysisGaugeDefinition) = mRecipeTool.CurrentGauges
                                    For Each gauge As AnalysisGaugeDefinition In gaugeList
                                        ' Builds one footer line per current gauge. The string
                                        ' starts as Nothing, and VB's & operator treats Nothing as
                                        ' empty. Each line ends with the two literal characters
                                        ' backslash and n, not a line feed.
                                        GaugeDescletTemplate = GaugeDescletTemplate & "<" & gauge.Name & ">"
                                        If mRecipeTool.Mode = RecipeTool.ModeValue.SingleRun Then
                                            GaugeDescletTemplate = GaugeDescletTemplate & " (<" & gauge.Name & "_PwfResult>)"
                                        End If
                                        GaugeDescletTemplate &= "\n"
                                    Next

                                    'Remove the last trailing \n  
                                    If Not String.IsNullOrWhiteSpace(GaugeDescletTemplate) Then GaugeDescletTemplate = GaugeDescletTemplate.Remove(GaugeDescletTemplate.Length - 2, 2)

                                    config.FooterTemplate = GaugeDescletTemplate
                                    ' The z unit is parsed from the name of the user's surface
                                    ' unit setting.
                                    config.SceneSettings3D.zUnit = units.length.create(UserConfiguration.Singleton.SurfaceUnits.ToString)
                                    Dim decimalPlaceResult As Integer
                                    ' Mil gets 2 decimal places and micron gets 1. Any other unit
                                    ' leaves the value at its default of 0.
                                    Select Case config.SceneSettings3D.zUnit
                                        Case units.length.mil
                                            decimalPlaceResult = 2
                                        Case units.length.micron
                                            decimalPlaceResult = 1
                                    End Select
                                    config.SceneSettings3D.zDecimalPlaces = decimalPlaceResult
                                    akxRecipe.OnDemand.LocalOutputConfig.Add(config)
                                End If

                                ' Clears any report entry before deciding whether to add one, so
                                ' no more than one is left.
                                locaAcqConfig = akxRecipe.OnDemand.LocalOutputConfig.Where(Function(x) x.GetType Is GetType(OutputConfigRecipeReport)).FirstOrDefault
                                If (Not locaAcqConfig Is Nothing) Then
                                    akxRecipe.OnDemand.LocalOutputConfig.Remove(locaAcqConfig)
                                End If
                                'Add the PDF report if it is activated in single run mode and report artifacts to be included in the report are selected.
                                If mRecipeTool.Mode = RecipeTool.ModeValue.SingleRun AndAlso (UserConfiguration.Singleton.RtaSettings.ReportSummary Or UserConfiguration.Singleton.RtaSettings.ReportContent <> OutputConfigRecipeReport.ContentValue.None) Then
                                    Dim AcqConfigRecipeReport = New OutputConfigRecipeReport()
                                    ' The suffix distinguishes the report file from the data files
                                    ' that share the same filename template.
                                    AcqConfigRecipeReport.FilenameSuffix = "Recipe Report"
                                    AcqConfigRecipeReport.Summary = UserConfiguration.Singleton.RtaSettings.ReportSummary
                                    AcqConfigRecipeReport.Content = UserConfiguration.Singleton.RtaSettings.ReportContent
                                    akxRecipe.OnDemand.LocalOutputConfig.Add(AcqConfigRecipeReport)
                                End If

                                Dim timestamp = Globals.Singleton.InspectionTimestamp
                                ' Uses the most recently used path template when the list has
                                ' entries, and the default template otherwise. Every "<Timestamp>"
                                ' placeholder, matched without regard to case, is replaced by the
                                ' shared inspection timestamp.
                                Dim savePathTemplate = If(UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Count > 0, UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Item(0), AutosaveSettings.DefaultOutputPathTemplate)
                                savePathTemplate = Regex.Replace(savePathTemplate, "<Timestamp>", timestamp, RegexOptions.IgnoreCase)
                                RecipeProcessor.singleton.SavePath = savePathTemplate

                                ' The filename template follows the same rule: the most recent
                                ' entry or the default, with the timestamp substituted.
                                Dim saveFileNameTemplate = If(UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Count > 0, UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Item(0), AutosaveSettings.DefaultFilenameTemplate)
                                saveFileNameTemplate = Regex.Replace(saveFileNameTemplate, "<Timestamp>", timestamp, RegexOptions.IgnoreCase)
                                RecipeProcessor.singleton.SaveFilename = saveFileNameTemplate

                            End If

                            'Metadata
                            akxRecipe.SetLotId(UserConfiguration.Singleton.Metadata.LotId)
                            ' The metadata is copied into the recipe copy before the required
                            ' fields are cleared below, so this acquisition still carries the
                            ' values the operator entered.
                            akxRecipe.SetOperatorId(UserConfiguration.Singleton.Metadata.OperatorId)
                            akxRecipe.SetProductId(UserConfiguration.Singleton.Metadata.ProductId)
                            akxRecipe.SetSerialNumberId(UserConfiguration.Singleton.Metadata.SerialNumberId)
                            akxRecipe.SetTestId(UserConfiguration.Singleton.Metadata.TestId)

                            ' With dual exposure, both exposures are scaled by the brightness
                            ' scale factor and joined with a comma. For example, 2 and 5 with a
                            ' factor of 10 give "20,50". Otherwise the camera driver's current
                            ' ShutterSpeed value is used.
                            If Globals.Singleton.CameraControlWindow.DualExposureSupported AndAlso Globals.Singleton.CameraControlWindow.DualExposureEnabled Then
                                Dim Exp1 As Single = CSng(Globals.Singleton.CameraControlWindow.DualExposure_Exp1 * frmCameraControl.BrightnessParameter_ScaleFactor)
                                Dim Exp2 As Single = CSng(Globals.Singleton.CameraControlWindow.DualExposure_Exp2 * frmCameraControl.BrightnessParameter_ScaleFactor)
                                akxRecipe.ExposureTime = Exp1.ToString & "," & Exp2.ToString
                            Else
                                akxRecipe.ExposureTime = DirectCast(DriverMgr.singleton.drv_camera, IDriver).global_properties("ShutterSpeed").val
                            End If

                            Dim cameraExposureCount As Integer
                            ' Only indices 0 and 1 have a configured count. Any other index leaves
                            ' the count at 0, and that value is still written to the camera
                            ' exposures property.
                            Select Case AkxRecipeProfileAcqIndex
                                Case 0
                                    cameraExposureCount = Globals.Singleton.CurrentIsmSettings.Measurement1CameraExposureCount
                                Case 1
                                    cameraExposureCount = Globals.Singleton.CurrentIsmSettings.Measurement2CameraExposureCount
                                Case Else
                            End Select

                            ConfigMgr.singleton.global_properties(ConfigMgr.PropertyName.CAMERA_EXPOSURES).set(cameraExposureCount)
                            ' The processor picks up this recipe when cmdAcquire runs below, so it
                            ' has to be assigned before that call.
                            RecipeProcessor.singleton.AkxRecipe = akxRecipe

                        ' Both calibration modes reset the same processor state as Standard mode,
                        ' and build a new recipe with a single step-height measurement in place of
                        ' the user's recipe.
                        Case ModeValue.AccuracyCheck, ModeValue.CalibrateFringeValue 'Acquire for a displacement calibration using the Upper and Lower calibration plains
                            RecipeProcessor.singleton.TrackedPartsGroup = String.Empty
                            RecipeProcessor.singleton.BaselineOccurrence.Clear()
                            RecipeProcessor.singleton.PartTracker = Nothing
                            RecipeProcessor.singleton.SkipRecipeAnalysis = False
                            Dim AnalysisOnly = New AnalysisRecipe
                            ' The data unit starts as the user's surface unit. Fringe-value
                            ' calibration overrides it with mil, here and again below.
                            AnalysisOnly.DataUnit = New units.length(UserConfiguration.Singleton.SurfaceUnits.ToString)
                            Dim myRoi As New ROI("ROI")

                            If (mMode = ModeValue.CalibrateFringeValue) Then
                                AnalysisOnly.DataUnit = units.length.mil
                            End If

                            Dim RectA As Rectangle = frmMain.AbsoluteRectangle(calUpperPlane.Bounds)
                            Dim RectB As Rectangle = frmMain.AbsoluteRectangle(calLowerPlane.Bounds)

                            ' The ROI starts at the upper plane's corner, takes the lower plane's
                            ' width and runs down to the lower plane's bottom edge. For example,
                            ' an upper top of 100 and a lower bottom of 399 give a height of 300.
                            ' The lower plane must lie below the upper one for the height to be
                            ' positive.
                            Dim CalibrationRec As New Rectangle(RectA.Location.X, RectA.Location.Y, RectB.Size.Width, RectB.Bottom - RectA.Top + 1)
                            myRoi.NormalizedRectangle = New NormalizedRectangleWithShape(New NormalizedRectangle(CalibrationRec, myCameraResolution), VelmeRel.Utility.Shape.Rectangle)
                            Dim msrGauge = New AnalysisGaugeDefinition("StepHeight", "Measured Offset")
                            ' The two regions are expressed relative to the combined rectangle, so
                            ' they stay in place inside the ROI once it is normalized.
                            Dim regionA As New NormalizedRectangleWithShape(New NormalizedRectangle(RectA, CalibrationRec))
                            Dim regionB As New NormalizedRectangleWithShape(New NormalizedRectangle(RectB, CalibrationRec))

                            msrGauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RegionA).set(regionA)
                            msrGauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RegionB).set(regionB)
                            ' Rotating about B levels the data on the lower plane before the
                            ' height difference to plane A is measured.
                            msrGauge.Gauge.properties.prop(GaugePropertyName.StepHeight.RotateAboutB).set(True)
                            msrGauge.Gauge.properties.prop(GaugePropertyName.StepHeight.AbsoluteValue).set(True) 'Display measurements as absolute values
                            AnalysisOnly.LocalGauges.Add(New AnalysisGaugeDefinition(msrGauge, True))

                            If (mMode = ModeValue.CalibrateFringeValue) Then
                                AnalysisOnly.DataUnit = units.length.mil
                                ' Fringe calibration reports length gauges in inches with 5
                                ' decimals. Accuracy checks use the user's unit, with a precision
                                ' equal to that unit setting's numeric value plus one.
                                AnalysisOnly.SetLengthGaugeUnitAndPrecision(units.length.inch, 5)
                            Else
                                AnalysisOnly.SetLengthGaugePrecision(UserConfiguration.Singleton.SurfaceUnits + 1)
                            End If

                            'Add a rotation filter to remove the tilt artifact introduced by the calibration tool (conical pyramid shape)
                            Dim filterCalSurfaceToRegionB = New VelmeRel.Algorithms.Filters.LSFRotate
                            ' The least-squares rotation is fitted on region B only, with its
                            ' offset taken relative to the region of interest.
                            filterCalSurfaceToRegionB.FitRegion = regionB
                            filterCalSurfaceToRegionB.[Offset] = VelmeRel.Algorithms.Filters.LSFRotate.OffsetValue.RegionOfInterest
                            AnalysisOnly.LocalDisplacementFilters.Add(filterCalSurfaceToRegionB)
                            AnalysisOnly.Children.Add(myRoi)

                            Dim akxTempRecipe = New akx_recipe
                            akxTempRecipe.OnDemand = AnalysisOnly

                            ' Only the fringe calibration recipe records an exposure time. The
                            ' accuracy check recipe leaves it unset.
                            If (mMode = ModeValue.CalibrateFringeValue) Then
                                akxTempRecipe.ExposureTime = DirectCast(DriverMgr.singleton.drv_camera, IDriver).global_properties("ShutterSpeed").val
                            End If

                            RecipeProcessor.singleton.AkxRecipe = akxTempRecipe
                    End Select

                    Dim MetadataSettingsUpdated As Boolean
                    ' Each metadata field flagged as required is blanked after use, so it has to
                    ' be entered again before the next acquisition. The metadata window is told to
                    ' refresh only when at least one field was cleared.
                    If (UserConfiguration.Singleton.Metadata.ProductIdRequired) Then
                        UserConfiguration.Singleton.Metadata.ProductId = String.Empty
                        MetadataSettingsUpdated = True
                    End If
                    If (UserConfiguration.Singleton.Metadata.LotIdRequired) Then
                        UserConfiguration.Singleton.Metadata.LotId = String.Empty
                        MetadataSettingsUpdated = True
                    End If
                    If (UserConfiguration.Singleton.Metadata.OperatorIdRequired) Then
                        UserConfiguration.Singleton.Metadata.OperatorId = String.Empty
                        MetadataSettingsUpdated = True
                    End If
                    If (UserConfiguration.Singleton.Metadata.TestIdRequired) Then
                        UserConfiguration.Singleton.Metadata.TestId = String.Empty
                        MetadataSettingsUpdated = True
                    End If
                    If (MetadataSettingsUpdated) Then
                        RaiseEvent UpdateMetadataSettingsWindow(Me)
                    End If

                    Try
                        ' The saved configuration is written only after this command returns.
                        AnalysisEngine.singleton.cmdAcquire()
                    Catch AcquisitionException As Exception
                        ' A failed acquisition command shows the platform name with underscores
                        ' removed, then End stops the whole process at once. No later cleanup or
                        ' save in this method runs.
                        MessageBox.Show(AcquisitionException.Message & vbLf & vbLf & "Surface Measurement will now close. Power cycle the " & AnalysisEngine.singleton.BasePlatform.ToString.Replace("_", String.Empty) & " before restarting the software.", "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    End Try

                Case Else
                    ' Clearing the recipe keeps the processor from running a recipe analysis
                    ' during the fringe-height calibration.
                    RecipeProcessor.singleton.AkxRecipe = Nothing

                    If (Not myGlobalKeyboardHook.Enabled) Then
                        myGlobalKeyboardHook.Enabled = True
                    End If

                    ' Opens a new brightness tracking window as an MDI child. Its title gets the
                    ' time in a form like "14h05m09s", because the h, m and s characters are
                    ' escaped as literals.
                    myfrmTrackData = New frmBrightnessStdDev()
                    myfrmTrackData.MdiParent = MdiParent
                    myfrmTrackData.Text = myfrmTrackData.Text & " " & Date.Now.ToString("yyyy-MM-dd HH\hmm\mss\s")
                    myfrmTrackData.Show()

                    Me.Focus()
                    ' The theoretical fringe height is taken directly from the grating pitch, with
                    ' its value and unit.
                    TheorecticalFringeHeight = New Single_w_length(myGrating.Pitch.val, myGrating.Pitch.unit)

                    ' CInt rounds each floating-point ROI coordinate to the nearest integer, with
                    ' halves going to the even neighbour, so 10.5 becomes 10 and 11.5 becomes 12.
                    Dim CalibrationArea As New Rectangle(CInt(myRegionOfInterest.Location.X), CInt(myRegionOfInterest.Location.Y), CInt(myRegionOfInterest.Size.Width), CInt(myRegionOfInterest.Size.Height))
                    Dim CalibrationShape As VelmeRel.Utility.Shape
                    ' The main menu is disabled before the calibration starts. This method never
                    ' turns it back on, not even in the Catch.
                    DirectCast(MdiParent, frmMain).EnableMainMenu(False)
                    ConfigMgr.singleton.acquisition_info.prop("ExposureTime").set(DirectCast(DriverMgr.singleton.drv_camera, IDriver).global_properties("ShutterSpeed").val)
                    AnalysisEngine.singleton.cmdFHCal(TheorecticalFringeHeight, 20, 17, CalibrationArea, CalibrationShape)
            End Select

            ' Persists configuration changes made above, including the cleared required metadata
            ' fields.
            UserConfiguration.Singleton.Save()
        Catch Ex As Exception
            ' On any exception from the preparation steps, listeners get MeasurementCompleted and
            ' the controls disabled at the start are enabled again. The exception itself is not
            ' shown or rethrown.
            RaiseEvent MeasurementCompleted(Me)
            'Restore context sensitive items to enabled 
            StatusStrip1.Enabled = True
            annvwrImageDisplay.Enabled = True
            SaveFullFieldImageToolStripMenuItem.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region 'methods

End Class

#Region "enums"


#End Region 'enums
