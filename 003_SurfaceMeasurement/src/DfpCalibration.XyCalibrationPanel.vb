' Two wizard panels for the DFP calibration flow, each doing its slow work on a BackgroundWorker.
' The XY panel steps the stage through a list of heights, offset from where it stood when Start
' ran, and captures and saves an image set at each height. It then fits XY calibration
' coefficients from those sets and writes them to the working folder. It also logs the
' mm-per-pixel resolution and field of view. The light compensation panel averages ten camera
' grabs into a smoothed, inverted compensation image and raises Complete when that succeeds. Both
' panels drive shared singletons (RecipeProcessor, DriverMgr, the stage axis), so their settings
' outlive a single run.
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Filters
Imports VelmeRel.DFP.DLPProjector
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.License
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class DfpCalibration
    Implements IDisposable

    Partial Private Class XyCalibrationWizardPanel
        Inherits WizardPanel

        Public Event Failed As FailedEventHandler
        Public Event Complete As CompleteEventHandler

        ''' <summary>
        ''' Builds the panel's controls. The Results page is created but not added to the tab
        ''' control here, and Start removes it if it is present, so each run begins showing only the
        ''' Event Log.
        ''' </summary>
        Public Sub New()
            mBackgroundWorker = New BackgroundWorker()
            mBackgroundWorker.WorkerSupportsCancellation = True
            mBackgroundWorker.WorkerReportsProgress = True


            mProgressBar = New VelmeRel.Controls.AdvancedProgressBar()
            mProgressBar.Width = mPanel.Width - 28
            ' Centres the bar horizontally. For example, a 500 px panel gives a bar 472 px wide at
            ' x = 250 - 236 = 14.
            mProgressBar.Location = New Point(mPanel.Width / 2 - mProgressBar.Width / 2, 20)
            mProgressBar.ValueDisplayFormat = VelmeRel.Controls.AdvancedProgressBar.ValueDisplayFormatValue.None
            mProgressBar.ValueVisible = False
            mPanel.Controls.Add(mProgressBar)

            lblPostMeasurementInstruction = New Label()
            lblPostMeasurementInstruction.Text = "Remove the XY Calibration target and press NEXT to continue."
            lblPostMeasurementInstruction.AutoSize = True
            mPanel.Controls.Add(lblPostMeasurementInstruction)
            ' Positioned after AutoSize has sized the label to its text, so the centring uses the
            ' real text width. It shares the progress bar's row and starts hidden.
            lblPostMeasurementInstruction.Location = New Point(mPanel.Width / 2 - lblPostMeasurementInstruction.Width / 2, mProgressBar.Top + 4)
            lblPostMeasurementInstruction.Visible = False

            mTabControl = New TabControl
            mTabControl.TabPages.Clear()
            mTabControl.Size = New System.Drawing.Size(mPanel.Width - 4, 160)
            mTabControl.Location = New Point(2, mProgressBar.Bottom + 18)
            mPanel.Controls.Add(mTabControl)

            tabpageProgress = New TabPage("Event Log")
            mTabControl.TabPages.Add(tabpageProgress)

            txtDetails = New TextBox()
            txtDetails.ScrollBars = ScrollBars.Vertical
            txtDetails.Multiline = True
            txtDetails.Size = New System.Drawing.Size(mTabControl.Width - 28, 112)
            txtDetails.Location = New Point(mTabControl.Width / 2 - txtDetails.Width / 2 - 4, 10)
            tabpageProgress.Controls.Add(txtDetails)

            tabpageResults = New TabPage("Results")

            lblCoefficients = New Label()
            lblCoefficients.Size = New System.Drawing.Size(mTabControl.Width / 2, mTabControl.Height - 18)
            lblCoefficients.Location = New Point(1, 1)
            tabpageResults.Controls.Add(lblCoefficients)

            mCalibrationMeasurements = New List(Of akx_daq)

            ' Build a recipe to capture calibration images
            CalibrationAkxRecipe = New akx_recipe
            ' These lines reset part tracking on the global RecipeProcessor, so any tracking set
            ' up before this panel is constructed is cleared.
            RecipeProcessor.singleton.TrackedPartsGroup = String.Empty
            RecipeProcessor.singleton.BaselineOccurrence.Clear()
            RecipeProcessor.singleton.PartTracker = Nothing
            ' The on-demand analysis of the capture recipe is a single ROI child. DoWork installs
            ' this recipe on the processor for the whole run.
            Dim everyMeasurement = New AnalysisRecipe
            everyMeasurement.Children.Add(New ROI("ROI"))
            CalibrationAkxRecipe.OnDemand = everyMeasurement

        End Sub

        Private tabpageProgress As TabPage
        Private tabpageResults As TabPage
        Private mTabControl As TabControl
        Private lblCoefficients As Label
        Private mXyCalibration As XYCalibration
        Private mBackgroundWorker As BackgroundWorker
        Private mProgressBar As VelmeRel.Controls.AdvancedProgressBar
        Private lblPostMeasurementInstruction As Label
        Private txtDetails As TextBox
        ''' <summary>
        ''' Offsets from the starting stage position, one capture per entry. Start refuses to run
        ''' while this list is empty.
        ''' </summary>
        Private mStageHeightsFromNominal As New List(Of Single_w_length)
        ''' <summary>
        ''' Last height requested through a relative-move driver. SetStageHeight needs it to turn an
        ''' absolute request into a delta, and it starts at 0.
        ''' </summary>
        Private _stageHeight As New Single_w_length(0, Units.length.millimeter)
        Private mMotionSettleTime As Single_w_time = New Single_w_time(250, VelmeRel.Utility.units.time.millisecond)
        Private mCalibrationTarget As XyCalibrationTarget
        Private mCalibrationMeasurements As List(Of akx_daq)
        Private mLRes As SizeF_w_length
        ''' <summary>
        ''' Absolute axis position in mm, recorded by Start only for the DFP_SM_150 family.
        ''' SetStageHeight adds each offset to it.
        ''' </summary>
        Private mMotionSystemInitialPosition As Single_w_length
        Private mLightCompensation As Intensity16
        Private CalibrationAkxRecipe As akx_recipe

        Public Property MotionSettleTime As Single_w_time
            Get
                Return mMotionSettleTime
            End Get
            Set(ByVal value As Single_w_time)
                ' Nothing or a negative duration is rejected. Zero is allowed and makes DoWork
                ' skip the settle wait.
                If IsNothing(value) OrElse value.val_as(units.time.millisecond) < 0 Then
                    Throw New Exception("MotionSettleTime cannot be less than zero.")
                End If
                mMotionSettleTime = New Single_w_time(value)
            End Set
        End Property

        Public Property LightCompensation As Intensity16
            Get
                Return mLightCompensation
            End Get
            Set(ByVal value As Intensity16)
                ' Assigning Nothing clears the compensation; any other value is stored as a new
                ' Intensity16 built from it.
                If IsNothing(value) Then
                    mLightCompensation = Nothing
                Else
                    mLightCompensation = New Intensity16(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Checks the preconditions, resets the progress UI and the measurement list, records the
        ''' stage origin, then wires the worker handlers and starts it. RunWorkerAsync throws if the
        ''' worker is still busy.
        ''' </summary>
        Public Sub Start()
            If mStageHeightsFromNominal.Count = 0 Then
                Throw New Exception("StageHeightsFromNominal must be assigned before calling Start.")
            End If
            If mCalibrationTarget Is Nothing Then
                Throw New Exception("CalibrationTarget must be assigned before calling Start.")
            End If
            mProgressBar.Text = String.Empty
            mProgressBar.Value = 0
            mProgressBar.Visible = True
            txtDetails.Clear()
            lblCoefficients.Text = String.Empty
            If mTabControl.TabPages.Contains(tabpageResults) Then
                mTabControl.TabPages.Remove(tabpageResults)
            End If
            mTabControl.SelectedTab = tabpageProgress
            mCalibrationMeasurements.Clear()

            ' Store the current stage pos (should be zero if last stage is leveling correctly)
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.DFP_SM_150, AnalysisEngine.Equipment_t.DFP_SM_150_DYNAMIC, AnalysisEngine.Equipment_t.DFP_SM_150_FLOW
                    ' Later offsets are relative to this reading, so a stage already at 12.5 mm
                    ' stays the zero point for the run.
                    mMotionSystemInitialPosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, VelmeRel.Utility.units.length.millimeter)
            End Select

            AddHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
            AddHandler mBackgroundWorker.ProgressChanged, AddressOf mBackgroundWorker_ProgressChanged
            AddHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
            mBackgroundWorker.RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' Only requests cancellation. The worker stops at its next CheckCancel and returns the
        ''' stage to offset 0 in its cancel handler.
        ''' </summary>
        Public Sub Cancel()
            mBackgroundWorker.CancelAsync()
            mCalibrationMeasurements.Clear()
        End Sub

        ''' <summary>
        ''' Turns a pending cancellation into an exception, so one catch in DoWork handles it from
        ''' any step of the loop.
        ''' </summary>
        Private Sub CheckCancel(ByVal worker As BackgroundWorker)
            If worker.CancellationPending Then
                Throw New OperationCanceledException()
            End If
        End Sub

        ''' <summary>
        ''' Moves the stage to an offset from the run's origin. For the Misumi axis the target is
        ''' absolute: origin 12.5 mm plus 0.3 mm gives 12.8 mm. Under the internal license, MoveTo
        ''' gets three extra motion arguments.
        ''' </summary>
        Private Sub SetStageHeight(ByVal Height As Single_w_length)

            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.DFP_SM_150, AnalysisEngine.Equipment_t.DFP_SM_150_DYNAMIC, AnalysisEngine.Equipment_t.DFP_SM_150_FLOW
                    ' Get stage height relative to zero position
                    ' 1) height = stage height - camera projector height
                    ' 2) get height relative to mMotionSystemInitialPosition
                    Dim MisumiPosition As New Single_w_length(mMotionSystemInitialPosition.val_as(units.length.millimeter) + Height.val_as(units.length.millimeter), units.length.millimeter)
                    If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License() Then
                        Globals.Singleton.SingleAxisMisumi.MoveTo(MisumiPosition, 12, 100, 50)
                    Else
                        Globals.Singleton.SingleAxisMisumi.MoveTo(MisumiPosition)
                    End If
                Case Else
                    ' Other drivers move relatively, by the difference from the last requested
                    ' height. For example, going from 100 um to 300 um moves 200 um farther. The
                    ' reset to 0 at the end of DoWork, or on cancel or error, brings _stageHeight
                    ' back to 0.
                    Dim delta As New Single_w_length(Height.val_as(units.length.micron) - _stageHeight.val_as(units.length.micron), units.length.micron)
                    DriverMgr.singleton.drv_part_motion().move_farther(delta, New Single_w_length(30, units.length.mil))
                    _stageHeight = New Single_w_length(Height)
            End Select
        End Sub

        ''' <summary>
        ''' For the Misumi axis this returns the raw absolute position in mm, not the offset from
        ''' the origin, so the logged "Current stage height" on that equipment is absolute. Other
        ''' drivers report abs_pos.
        ''' </summary>
        Private Function GetStageHeight() As Single_w_length
            Dim StageHeight As Single_w_length
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.DFP_SM_150, AnalysisEngine.Equipment_t.DFP_SM_150_DYNAMIC, AnalysisEngine.Equipment_t.DFP_SM_150_FLOW
                    StageHeight = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, VelmeRel.Utility.units.length.millimeter)
                Case Else
                    StageHeight = DriverMgr.singleton.drv_part_motion().abs_pos()
            End Select
            Return StageHeight
        End Function

        ''' <summary>
        ''' Runs on the worker thread. It captures one image set per height, restores the capture
        ''' settings, returns the stage to offset 0, then calibrates and logs resolution and field
        ''' of view. Cancellation and errors both try to return the stage to offset 0 before the
        ''' worker ends.
        ''' </summary>
        Private Sub mBackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs)
            RecipeProcessor.singleton.AkxRecipe = CalibrationAkxRecipe
            Try


                ' Five heights give seven steps. Steps 1–5 are captures, step 6 resets the stage
                ' and step 7 calculates.
                Dim numSteps As Integer = mStageHeightsFromNominal.Count + 2 ' begin and end
                ' Captures skip recipe analysis and use both fringe shift directions until the
                ' loop finishes. Both settings are restored after the loop, and in Finally when a
                ' cancel or error ends the run.
                RecipeProcessor.singleton().SkipRecipeAnalysis = True

                DriverMgr.singleton.drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShift2Direction).set(FringeShift2DirectionEnum.Both)

                Dim bw As BackgroundWorker = sender
                ' Image sets and CameraCalibration.xml are written under this folder in common
                ' application data.
                Dim workingDir As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement\Working")
                mCalibrationMeasurements.Clear()
                For n As Integer = 0 To (mStageHeightsFromNominal.Count - 1)
                    Dim p As String

                    CheckCancel(bw)

                    'Reset stage position
                    p = "Current stage height: " & CInt(GetStageHeight.val_as(units.length.micron)).ToString("D5") & "um"
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    p = "Setting stage height to " & mStageHeightsFromNominal(n).val_as(units.length.micron) & "um from start..."
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    SetStageHeight(mStageHeightsFromNominal(n))
                    CheckCancel(bw)
                    p = p & "done."
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)

                    CheckCancel(bw)

                    'Wait for motion to settle
                    p = "Current stage height: " & CInt(GetStageHeight.val_as(units.length.micron)).ToString("D5") & "um"
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    CheckCancel(bw)
                    p = "Waiting " & mMotionSettleTime.val_as(units.time.millisecond) & "ms..."
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    System.Threading.Thread.Sleep(mMotionSettleTime.val_as(units.time.millisecond))


                    CheckCancel(bw)

                    p = "Taking measurement " & (n + 1) & " of " & (numSteps - 2) & "..."
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    ' The list was cleared before the loop and gains exactly one entry per pass.
                    ' Index n is therefore the set just captured, which the save below relies on.
                    mCalibrationMeasurements.Add(CalibrationMeasurement())

                    ' Sets fringetype to FT_NONE on intensity images 15 through 23 of the newest
                    ' set before it is saved and used in the fit.
                    For i As Integer = 15 To 23
                        mCalibrationMeasurements(mCalibrationMeasurements.Count - 1).intensity(i).fringetype = VelmeRel.Algorithms.FringeType_t.FT_NONE
                    Next
                    CheckCancel(bw)
                    p = p & "done"
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                    CheckCancel(bw)

                    p = "Saving XY Calibration Image Set " & (n + 1) & " of " & (numSteps - 2) & "..."
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)

                    ' The index is padded to two digits. For example, the third set is saved as
                    ' "XY Calibration Image Set 03.akx_daq".
                    mCalibrationMeasurements(n).save(workingDir.FullName & "\XY Calibration Image Set " & (n + 1).ToString("D2") & ".akx_daq")
                    CheckCancel(bw)
                    p = p & "done"
                    ReportProgress(bw, p & vbCrLf, n + 1, numSteps)
                Next
                ' Restored here before the calibration runs, and again in Finally so a cancel or
                ' error also restores them.
                RecipeProcessor.singleton.SkipRecipeAnalysis = False
                'set back fringeshiftdirection back to default before processing the image.
                DriverMgr.singleton.drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShift2Direction).set(FringeShift2DirectionEnum.DefaultDirection)

                Dim p2 As String
                CheckCancel(bw)
                p2 = "Resetting stage to initial position..."
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)
                ' Offset 0 sends the Misumi axis back to the recorded origin. Relative drivers
                ' move by minus the last requested height.
                SetStageHeight(New Single_w_length(0, units.length.micron))
                CheckCancel(bw)
                p2 = p2 & "done."
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)
                p2 = "Current stage height: " & CInt(GetStageHeight().val_as(units.length.micron)).ToString("D5") & "um"
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)


                CheckCancel(bw)
                p2 = "Calculating xy calibration coefficients... (be patient)"
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                mXyCalibration = New XYCalibration
                ' A calibration failure is logged and shown in the event log, then rethrown
                ' wrapped with only its message. The outer catch then resets the stage and
                ' rethrows again, so the worker completes with an error.
                Try
                    mXyCalibration.Calibrate(mCalibrationMeasurements, mCalibrationTarget.CircleSpacing, mCalibrationTarget.CircleGridLayout)
                Catch ex As Exception
                    LogFile.info("SurfaceMeasurement", "XYCalibrationWizardPanel - DoWork - exception calling mXyCalibration.Calibrate method: " & ex.Message)
                    ReportProgress(bw, "There was an error: " & ex.Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
                    Throw New Exception("XY calibration failed: " & ex.Message)
                End Try

                ' After the fit, the camera coefficients K3, P1 and P2 are forced to zero, as are
                ' all five projector coefficients below. Only the camera property set is written
                ' to CameraCalibration.xml.
                mXyCalibration.properties(XYCalibration.PropertyName.Coeff_K3).set(0)
                mXyCalibration.properties(XYCalibration.PropertyName.Coeff_P1).set(0)
                mXyCalibration.properties(XYCalibration.PropertyName.Coeff_P2).set(0)

                mXyCalibration.ProjectorCalibration(XYCalibration.PropertyName.Coeff_K3).set(0)
                mXyCalibration.ProjectorCalibration(XYCalibration.PropertyName.Coeff_P1).set(0)
                mXyCalibration.ProjectorCalibration(XYCalibration.PropertyName.Coeff_P2).set(0)
                mXyCalibration.ProjectorCalibration(XYCalibration.PropertyName.Coeff_K1).set(0)
                mXyCalibration.ProjectorCalibration(XYCalibration.PropertyName.Coeff_K2).set(0)
                p2 = p2 & "done"
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                p2 = "Saving working Camera Calibration results..."
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
                property_set.to_xml_file(mXyCalibration.properties, workingDir.FullName & "\" & "CameraCalibration.xml")
                p2 = p2 & "done"
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                p2 = "Average Distance Between Circles = " & mXyCalibration.AverageDistanceBetweenCircles.val & " pixels"
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                ' Resolution in mm per pixel is the target's circle spacing divided by the mean
                ' pixel distance between circles. For example, 2 mm / 80 px = 0.025 mm/pixel.
                Dim LRes As New Single_w_length(mCalibrationTarget.CircleSpacing.val_as(VelmeRel.Utility.units.length.millimeter) / mXyCalibration.AverageDistanceBetweenCircles.val, VelmeRel.Utility.units.length.millimeter)

                p2 = "LRES = " & LRes.val_as(VelmeRel.Utility.units.length.millimeter) & "mm/pixel"

                ' The same resolution is used for both axes, so the pixels are treated as square.
                mLRes = New SizeF_w_length(LRes.val_as(VelmeRel.Utility.units.length.millimeter), LRes.val_as(VelmeRel.Utility.units.length.millimeter), VelmeRel.Utility.units.length.millimeter)
                ' The field of view is the resolution times the camera's pixel count on each axis.
                ' For example, 0.025 × 2048 = 51.20 and 0.025 × 1536 = 38.40.
                p2 = "FOV = " & (mLRes.val_as(VelmeRel.Utility.units.length.millimeter).Width * DriverMgr.singleton.drv_camera.resolution.Width).ToString("F2") & " x " & (mLRes.val_as(VelmeRel.Utility.units.length.millimeter).Height * DriverMgr.singleton.drv_camera.resolution.Height).ToString("F2")
                ReportProgress(bw, p2 & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
            Catch ex As OperationCanceledException
                ' Setting e.Cancel marks the run as cancelled rather than failed for
                ' RunWorkerCompleted. The stage still goes back to offset 0.
                e.Cancel = True
                SetStageHeight(New Single_w_length(0, units.length.micron))
            Catch ex As Exception
                LogFile.info("SurfaceMeasurement", "XYCalibrationWizardPanel - DoWork - Exception: " & ex.Message & " " & ex.StackTrace)
                SetStageHeight(New Single_w_length(0, units.length.micron))
                Throw
            Finally
                RecipeProcessor.singleton.SkipRecipeAnalysis = False
                DriverMgr.singleton.drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShift2Direction).set(FringeShift2DirectionEnum.DefaultDirection)
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the UI thread. UserState must be a Progress object, and each entry is
        ''' timestamped and prepended so the log reads newest first.
        ''' </summary>
        Private Sub mBackgroundWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
            Dim p As Progress
            p = e.UserState
            txtDetails.Text = "[" & Now.ToString & "] " & p.log & txtDetails.Text
            mProgressBar.Value = p.Percent
            mProgressBar.Text = "Step " & p.currentStep & " of " & p.numSteps & "..."
        End Sub
    End Class

    Partial Private Class LightCompensation
        Inherits WizardPanel
        Public Event Complete As CompleteEventHandler
        Private lblInfo As System.Windows.Forms.Label
        Private mBackgroundWorker As BackgroundWorker
        Private mLightCompensation As Intensity16

        ''' <summary>
        ''' Builds a single status label, centred vertically in the panel.
        ''' </summary>
        Public Sub New()
            mBackgroundWorker = New BackgroundWorker()
            mBackgroundWorker.WorkerSupportsCancellation = True
            mBackgroundWorker.WorkerReportsProgress = True

            lblInfo = New Label()
            lblInfo.Text = "Working..."
            lblInfo.TextAlign = ContentAlignment.MiddleCenter
            lblInfo.Width = mPanel.Width()
            mPanel.Controls.Add(lblInfo)
            lblInfo.Location = New Point(0, mPanel.Height / 2 - lblInfo.Height / 2)
        End Sub

        ''' <summary>
        ''' Handlers are attached on every Start and detached in RunWorkerCompleted, so repeated
        ''' runs do not stack duplicate handlers.
        ''' </summary>
        Public Sub Start()
            lblInfo.Text = "Working..."
            lblInfo.Invalidate()
            AddHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
            AddHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
            mBackgroundWorker.RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' Takes the first image from each of ten grabs (x runs 0 to 9) and averages them pixel by
        ''' pixel. The mean is smoothed with the moving-average filter and inverted, then saved as
        ''' LightCompensation.png in the working folder. Only OperationCanceledException is caught,
        ''' so any other failure reaches RunWorkerCompleted as e.Error.
        ''' </summary>
        Private Sub mBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
            Try
                Dim grabs As List(Of Intensity16) = New List(Of Intensity16)
                Dim x As Integer = 0
                While x <= 9
                    grabs.Add(DriverMgr.singleton.drv_camera.grab()(0))
                    x += 1
                End While

                ' Calculate light compensation image
                mLightCompensation = Intensity16.matrix_mean(grabs)
                Dim MovAve As IFilter = New MovingAverage(5, 3, 2)
                MovAve.apply(mLightCompensation)
                mLightCompensation.invert()

                mLightCompensation.make_bitmap().Save(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement\Working\LightCompensation.png")

            Catch Exception As OperationCanceledException
                e.Cancel = True
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing until a DoWork run has assigned the compensation image.
        ''' </summary>
        Public ReadOnly Property vr() As Intensity16
            Get
                Return mLightCompensation
            End Get
        End Property

        ''' <summary>
        ''' Complete is raised and the next instruction shown only when the run neither was
        ''' cancelled nor failed. Otherwise the label keeps showing "Working...".
        ''' </summary>
        Private Sub mBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            RemoveHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
            RemoveHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
            If Not e.Cancelled AndAlso e.[Error] Is Nothing Then
                lblInfo.Text = "Install the XY Calibration target and press NEXT to continue."
                RaiseEvent Complete(Me)
            End If
        End Sub

        Public Delegate Sub CompleteEventHandler(sender As Object)
    End Class


End Class
