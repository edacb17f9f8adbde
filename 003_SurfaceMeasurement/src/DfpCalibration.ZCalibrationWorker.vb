' Runs a stage-height calibration on a BackgroundWorker: the stage is stepped through each height
' in mStageHeightsFromNominal, one surface measurement is taken per height, and a volumetric
' calibration is fitted from the measured displacements against those heights. The fitted
' calibration is then checked by a test acquisition whose coplanarity gauge decides pass or fail.
' DoWork does the motion and measurement and reports each step through ReportProgress. The
' CalibrationProgress objects it posts reach ProgressChanged, which updates the log text and the
' progress bar. RunWorkerCompleted returns the stage, shows the outcome and raises Complete, and a
' small camera selection form maps list entries to serial numbers.
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms

Imports System.ComponentModel
Imports Basler.Pylon
Imports VelmeRel.Algorithms.Filters

Imports VelmeRel.Engine
Imports VelmeRel.Utility.units
Imports VelmeRel.Utility
Imports VelmeRel.Controls
Imports VelmeRel.License

Partial Public Class DfpCalibration
    Implements IDisposable

    ''' <summary>
    ''' Handler signatures for events of the class; each passes the sender plus one value, such as a
    ''' visibility flag, a zoom choice, a percentage or an offset.
    ''' </summary>
    Public Delegate Sub ChangeAlignmentGridVisibilityEventHandler(ByVal sender As Object, ByVal Visible As Boolean)
    Public Delegate Sub ChangeZoomEventHandler(ByVal sender As Object, ByVal Zoom As ZoomValue)
    Public Delegate Sub ExposureChangedEventHandler(ByVal sender As Object, ByVal Percent As Single)
    Public Delegate Sub GainChangedEventHandler(ByVal sender As Object, ByVal Percent As Single)
    Public Delegate Sub UpdateAlignmentGridVerticalOffsetEventHandler(ByVal sender As Object, ByVal Offset As Integer)

    ''' <summary>
    ''' Members carry the listed integers, so CInt on a member gives 460, 525 or 613 rather than 0,
    ''' 1 or 2.
    ''' </summary>
    Public Enum RgbWavelength As Integer
        Blue = 460
        Green = 525
        Red = 613
    End Enum

    ''' <summary>
    ''' ZoomToFit is 0, so it is the value an uninitialized ZoomValue holds.
    ''' </summary>
    Public Enum ZoomValue As Integer
        ZoomToFit = 0
        Zoom100 = 1
    End Enum

    Partial Private Class zCalibration

        ''' <summary>
        ''' Carrier passed as UserState from ReportProgress to ProgressChanged, so the UI gets the
        ''' log text and step counts along with the percentage.
        ''' </summary>
        Private Class CalibrationProgress
            Public log As String
            Public numSteps As Integer
            Public currentStep As Integer
            Public Percent As Integer
        End Class

        ''' <summary>
        ''' Runs on the worker thread. An OperationCanceledException from the cancel checks sets
        ''' e.Cancel. Any other exception leaves the method, and BackgroundWorker reports it as
        ''' e.Error in RunWorkerCompleted.
        ''' </summary>
        Private Sub mBackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

            ' DualPhase is cleared first, so it is on only when both the internal license and the
            ' global averaging flag are set, whatever an earlier run left behind.
            CalibrationAkxRecipe.OnDemand.DualPhase = False
            If LicenseCheck.VelmeRel_Internal_License() Then
                If Globals.Singleton.DualPhaseAveraging Then
                    CalibrationAkxRecipe.OnDemand.DualPhase = True
                End If
            End If
            ' Measurements below use whichever recipe the RecipeProcessor holds, so the
            ' calibration recipe is installed before the first acquisition.
            RecipeProcessor.singleton.AkxRecipe = CalibrationAkxRecipe

            ' Declared outside the Try so that Finally can unhook it if the test step was reached.
            Dim mCalibrationTestHook As DFPMeasurementEventTarget = Nothing
            Try

                ' There is one step per stage height, plus one for the return to start and one for
                ' fitting and testing. For example, 3 heights give 5 steps, and the last step
                ' reports 100%.
                Dim numSteps = mStageHeightsFromNominal.Count + 2

                Dim Worker As BackgroundWorker = CType(sender, BackgroundWorker)

                mCalibrationMeasurements.Clear()
                Dim Message As String
                ' D5 pads the micron value to five digits, so 42 um shows as 00042um.
                Message = "Current stage height: " & CInt(GetStageHeight.val_as(units.length.micron)).ToString("D5") & "um"
                ReportProgress(Worker, Message & vbCrLf, 1, numSteps)

                '//offset the stage by the desired start offset if have been selected e.g. if start and trigger for
                '//calibration save S1 are different

                If mStartOffset IsNot Nothing AndAlso mStartOffset.val_as(units.length.millimeter) <> 0.0F Then
                    ' A non-zero start offset moves the stage before the sweep. A null offset, or
                    ' one of exactly 0 mm, skips this block.
                    Message = "Offsetting stage height by " & CInt(mStartOffset.val_as(units.length.micron)).ToString("D5") & "um..."
                    ReportProgress(Worker, Message & vbCrLf, 1, numSteps)
                    SetStageHeight(mStartOffset)
                    ' For the listed equipment types, the motion axis position after the offset is
                    ' kept as the initial position.
                    If AnalysisEngine.singleton.Equipment = CType(18, AnalysisEngine.Equipment_t) Or AnalysisEngine.singleton.Equipment = CType(19, AnalysisEngine.Equipment_t) Or AnalysisEngine.singleton.Equipment = CType(27, AnalysisEngine.Equipment_t) Then
                        mMotionSystemInitialPosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, units.length.millimeter)
                    End If
                    Message &= "done."
                    ReportProgress(Worker, Message & vbCrLf, 1, numSteps)
                End If

                ' Each height is set, left to settle, and then measured. This keeps
                ' mCalibrationMeasurements in the same order as mStageHeightsFromNominal, so the
                ' two line up index by index when passed to the fit.
                For x As Integer = 0 To mStageHeightsFromNominal.Count - 1
                    CheckCancel(Worker)
                    Message = "Setting stage height to " & mStageHeightsFromNominal.Item(x).val_as(units.length.micron) & "um from start..."
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                    SetStageHeight(mStageHeightsFromNominal.Item(x))
                    CheckCancel(Worker)
                    Message &= "done."
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                    CheckCancel(Worker)
                    Message = "Current stage height: " & CInt(GetStageHeight.val_as(units.length.micron)).ToString("D5") & "um"
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                    CheckCancel(Worker)
                    Message = "Waiting " & mMotionSettleTime.val_as(units.time.millisecond) & "ms..."
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                    ' The sleep blocks only the worker thread and spaces the move from the
                    ' acquisition by mMotionSettleTime.
                    System.Threading.Thread.Sleep(mMotionSettleTime.val_as(units.time.millisecond))
                    CheckCancel(Worker)
                    ' numSteps - 2 is the number of stage heights, so the text reads like "Taking
                    ' measurement 2 of 3".
                    Message = "Taking measurement " & x + 1 & " of " & numSteps - 2 & "..."
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                    ' CalibrationMeasurement blocks until the acquisition result arrives, or
                    ' throws if none does.
                    mCalibrationMeasurements.Add(Me.CalibrationMeasurement())
                    CheckCancel(Worker)
                    Message &= "done."
                    ReportProgress(Worker, Message & vbCrLf, x + 1, numSteps)
                Next

                'set the stage back to the start
                CheckCancel(Worker)
                ' The start position is requested as 0 um. RunWorkerCompleted requests the same
                ' again, so the stage also returns after a cancel or an error.
                Message = "Resetting stage to initial position..."
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)
                SetStageHeight(New Single_w_length(0, units.length.micron))
                Message &= "done."
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)
                CheckCancel(Worker)
                Message = "Current stage height: " & CInt(GetStageHeight.val_as(units.length.micron)).ToString("D5") & "um"
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 1, numSteps)

                Message = "Calculating volumetric calibration coefficients..."
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
                'calibrate the motion
                Dim disps As New List(Of Displacement)
                ' Only the displacement part of each measurement enters the fit.
                For Each akxdisp In mCalibrationMeasurements
                    disps.Add(akxdisp.disp)
                Next
                Dim domain_min As Displacement = Nothing
                Dim domain_max As Displacement = Nothing
                Dim coeffs As Displacement() = Nothing
                ' Order 2 goes through calibrate2, which gives no domain. Any other order calls
                ' calibrate, which may fill domain_min and domain_max.
                If mOrder = 2 Then
                    coeffs = mVolumetricCalibration.calibrate2(disps.ToArray, mStageHeightsFromNominal.ToArray)
                Else
                    coeffs = mVolumetricCalibration.calibrate(disps.ToArray, mStageHeightsFromNominal.ToArray, mOrder, domain_min, domain_max)
                End If

                CheckCancel(Worker)
                mVolumetricCalibration.coefficients = coeffs
                ' The domain limits are replaced only when calibrate supplied both, so if either
                ' is missing the previous limits stay.
                If mOrder <> 2 AndAlso domain_min IsNot Nothing AndAlso domain_max IsNot Nothing Then
                    mVolumetricCalibration.domain_min = domain_min
                    mVolumetricCalibration.domain_max = domain_max
                End If

                Message &= "done."
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                'to test the calibration, measure current surface and then move the stage to the highest displacement point
                'to recreate and evaluate coplanarity.
                Message = "Testing the calibration..."
                ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                ' Reset before the test, so a cancel or error leaves the run marked as failed.
                mCalibrationTestPassed = False

                'create a recipe to acquire images and analyze
                CalibrationTestAnalysisRecipe = New AnalysisRecipe()

                ' Without an XY calibration, the test ROI is the full field. Otherwise it is the
                ' undistorted extents, normalized against the camera resolution.
                If ConfigMgr.singleton.XYCalibration Is Nothing Then
                    CalibrationTestRoi = New ROI("ROI")
                    ReportProgress(Worker, "ROI Bounds: Full-Field" & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                Else

                    Dim roiBounds As System.Drawing.Rectangle = ConfigMgr.singleton.XYCalibration.UndistortExtents
                    CalibrationTestRoi = New ROI("ROI", New NormalizedRectangleWithShape(New NormalizedRectangle(roiBounds, DriverMgr.singleton.drv_camera.resolution), CType(0, Shape)))
                    ReportProgress(Worker, "ROI Bounds: " & roiBounds.ToString() & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
                End If
                ' This ROI is the only child added to the recipe, which is why its result is later
                ' read from Children.Item(0).
                CalibrationTestAnalysisRecipe.Children.Add(CalibrationTestRoi)

                CalibrationTestAkxRecipe = New akx_recipe()

                CalibrationTestAnalysisRecipe.DualPhase = False
                If LicenseCheck.VelmeRel_Internal_License() Then
                    If Globals.Singleton.DualPhaseAveraging Then
                        CalibrationTestAnalysisRecipe.DualPhase = True
                    End If
                End If

                CalibrationTestAkxRecipe.OnDemand = CalibrationTestAnalysisRecipe

                'create a volumetric calibration filter
                Dim f As IFilter
                ' Three coefficients select VolumetricCalibrationFilter2, and any other count
                ' selects VolumetricCalibrationFilter. Either filter is handed
                ' mVolumetricCalibration with the coefficients just stored.
                If coeffs.Count = 3 Then
                    f = New VolumetricCalibrationFilter2
                    CType(f, VolumetricCalibrationFilter2).VolCalib = mVolumetricCalibration
                Else
                    f = New VolumetricCalibrationFilter
                    CType(f, VolumetricCalibrationFilter).VolCalib = mVolumetricCalibration
                End If

                ' The calibration filter is added first, so any smoothing filters added below
                ' follow it in the list.
                CalibrationTestRoi.LocalDisplacementFilters.Add(f)

                ' Smoothing depends on the equipment type: the first group gets two Gaussian
                ' blurs, the other listed type gets three moving averages, and any other type gets
                ' none.
                Select Case AnalysisEngine.singleton.Equipment


                    Case CType(18, AnalysisEngine.Equipment_t), _
                         CType(19, AnalysisEngine.Equipment_t), _
                         CType(26, AnalysisEngine.Equipment_t), _
                         CType(27, AnalysisEngine.Equipment_t), _
                         CType(29, AnalysisEngine.Equipment_t)

                        ' And for DFP user care little about noise

                        Dim spikePercentage As Integer = 15
                        For i As Integer = 1 To 2
                            CalibrationTestRoi.LocalDisplacementFilters.Add(New GaussianBlurFilter(spikePercentage))
                        Next

                    Case CType(28, AnalysisEngine.Equipment_t)
                        'Post DRT gauss filter.
                        Dim threshold As Integer = 25 ' 25 um usually filtered is near 60 or 70 any error beyond that good to be filtered out 
                        Dim spikePercentage As Integer = 15
                        For i As Integer = 1 To 3
                            CalibrationTestRoi.LocalDisplacementFilters.Add(New MovingAverage(threshold, spikePercentage, 2))
                        Next


                End Select

                'add a coplaranty limit, although not used for pass/fail
                Dim coplanarity As New AnalysisGaugeDefinition(Gauges.GaugeName.Coplanarity)
                ' The fail limit widens with mLRes: it is 6 um plus twice its micron width, so a
                ' width of 10 gives 26 um.
                coplanarity.LimitFailHigh = New Single_w_unit(6.0F + mLRes.val_as(units.length.micron).Width * 2.0F, units.length.micron)
                CalibrationTestRoi.LocalGauges.Add(coplanarity)

                ' Switching the processor to the test recipe makes the next acquisition apply the
                ' calibration filter and the coplanarity gauge.
                RecipeProcessor.singleton.AkxRecipe = CalibrationTestAkxRecipe
                ' The hook is attached before cmdAcquire so that the result event of this
                ' acquisition is not missed.
                mCalibrationTestHook = New DFPMeasurementEventTarget
                mCalibrationTestHook.HookEvents()

                'Since the recipe is set to auto-acquire, this will acquire images and analyze as the recipe dictates
                AnalysisEngine.singleton.cmdAcquire()

                ' A False from WaitForResult becomes an exception, which reaches
                ' RunWorkerCompleted as e.Error.
                If mCalibrationTestHook.WaitForResult() Then

                    mCalibrationTestHook.UnhookEvents()

                    Message &= "done."
                    ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                    'next show the results of the verification test in the log
                    System.Threading.Thread.Sleep(200)

                    ' The first ROI result holds the test data. mLRes is then attached to each
                    ' part that is present, the same way CalibrationMeasurement does it.
                    mCalibrationTest = New akx_disp(mCalibrationTestHook.Result.RecipeResult.OnDemand.Children.Item(0).Data)

                    'should add lres to data
                    If mCalibrationTest.intensity IsNot Nothing Then
                        For Each i In mCalibrationTest.intensity
                            i.lres = mLRes
                        Next
                    End If

                    If mCalibrationTest.phase IsNot Nothing Then
                        mCalibrationTest.phase.lres = mLRes
                    End If
                    If mCalibrationTest.disp IsNot Nothing Then
                        mCalibrationTest.disp.lres = mLRes
                    End If
                    ' The first calculated gauge of the ROI is taken as the coplanarity result.
                    mCalibrationTestCoplanarity = New AnalysisGaugeResult(mCalibrationTestHook.Result.RecipeResult.OnDemand.Children.Item(0).CalculatedGauges.Item(0))
                    Message = "Max Allowable Coplanarity = " & coplanarity.LimitFailHigh.val_as(units.length.micron).ToString("F1") & " microns"
                    ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)
                    System.Threading.Thread.Sleep(200)

                    Dim Pass As String
                    ' Gauge result code 4 counts as a fail. Any other code passes and sets
                    ' mCalibrationTestPassed.
                    If mCalibrationTestCoplanarity.Result = CType(4, AnalysisGaugeResult.GaugeResult) Then
                        Pass = "(FAIL)"
                    Else
                        Pass = "(PASS)"
                        mCalibrationTestPassed = True
                    End If
                    Message = "Measured Coplanarity = " & mCalibrationTestCoplanarity.Value.val_as(units.length.micron).ToString("F1") & " microns " & Pass
                    ReportProgress(Worker, Message & vbCrLf, mStageHeightsFromNominal.Count + 2, numSteps)

                Else
                    Throw New Exception("Measurement failure, see log.")
                End If

            Catch ex As OperationCanceledException
                ' Cancellation is marked on the event args rather than rethrown, so
                ' RunWorkerCompleted sees e.Cancelled.
                e.Cancel = True
            Finally
                If mCalibrationTestHook IsNot Nothing Then
                    mCalibrationTestHook.UnhookEvents()
                End If
                ' The DoWork and ProgressChanged handlers are removed after every run, so they
                ' have to be attached again before the worker is started once more.
                RemoveHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
                RemoveHandler mBackgroundWorker.ProgressChanged, AddressOf mBackgroundWorker_ProgressChanged

            End Try

        End Sub

        ''' <summary>
        ''' Runs where BackgroundWorker raises ProgressChanged, not inside DoWork. Each new
        ''' timestamped log entry is put in front of the existing text, so the latest entry appears
        ''' first.
        ''' </summary>
        Private Sub mBackgroundWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)

            Dim myCalibrationProgress As CalibrationProgress = e.UserState
            txtDetails.Text = "[" & Now.ToString() & "] " & myCalibrationProgress.log & txtDetails.Text
            mProgressBar.Value = myCalibrationProgress.Percent
            mProgressBar.Text = "Step " & myCalibrationProgress.currentStep & " of " & myCalibrationProgress.numSteps & "..."

        End Sub

        ''' <summary>
        ''' Signature of Complete; Passed carries mCalibrationTestPassed.
        ''' </summary>
        Public Delegate Sub CompleteEventHandler(ByVal sender As Object, ByVal Passed As Boolean)

        ''' <summary>
        ''' The stage is sent back to 0 um whatever the outcome. A cancel or an error is only
        ''' logged, and only a normal finish hides the progress bar and shows the save instruction.
        ''' Complete is raised in all three cases, with Passed False unless the test passed.
        ''' </summary>
        Private Sub mBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

            RemoveHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted


            'go back to the original height of the stage
            SetStageHeight(New Single_w_length(0.0F, units.length.micron))

            If e.Cancelled Then
                txtDetails.Text = "Calibration has been cancelled." & vbCrLf & txtDetails.Text
            ElseIf (e.Error IsNot Nothing) Then
                txtDetails.Text = "Error: " & e.Error.Message & vbCrLf & txtDetails.Text
            Else
                mProgressBar.Visible = False
                mProgressBar.Text = String.Empty
                mProgressBar.Value = 0
                ' A failed test pre-checks saving of the calibration measurements. The checkbox is
                ' shown only under the internal license.
                If (mCalibrationTestPassed) Then
                    lblPostMeasurementInstruction.Text = "Press NEXT to accept and save calibration results."
                    chkSaveCalibrationMeasurements.Checked = False
                Else
                    lblPostMeasurementInstruction.Text = "Press NEXT to accept and save FAILED calibration results."
                    chkSaveCalibrationMeasurements.Checked = True
                End If
                lblPostMeasurementInstruction.Visible = True
                If LicenseCheck.VelmeRel_Internal_License Then
                    chkSaveCalibrationMeasurements.Visible = True
                End If
            End If
            RaiseEvent Complete(Me, mCalibrationTestPassed)

        End Sub

        ''' <summary>
        ''' Percent is currentStep*100/numSteps converted to Integer, so step 1 of 6 gives 16.67,
        ''' stored as 17. The progress is posted through mBackgroundWorker with the
        ''' CalibrationProgress as UserState.
        ''' </summary>
        Private Sub ReportProgress(ByVal Worker As BackgroundWorker, ByVal Log As String, ByVal currentStep As Integer, ByVal numSteps As Integer)

            Dim myCalibrationProgress As New CalibrationProgress()
            myCalibrationProgress.log = Log
            myCalibrationProgress.currentStep = currentStep
            myCalibrationProgress.numSteps = numSteps
            myCalibrationProgress.Percent = currentStep * 100 / numSteps
            VelmeRel.Algorithms.LogFile.info("ReportProgress", "currentStep = " & currentStep)
            VelmeRel.Algorithms.LogFile.info("ReportProgress", "numSteps = " & numSteps)
            VelmeRel.Algorithms.LogFile.info("ReportProgress", "myCalibrationProgress.Percent = " & myCalibrationProgress.Percent)

            mBackgroundWorker.ReportProgress(myCalibrationProgress.Percent, myCalibrationProgress)

        End Sub

        ''' <summary>
        ''' Turns a pending cancel request into an OperationCanceledException, which the Catch in
        ''' DoWork maps to e.Cancel.
        ''' </summary>
        Private Sub CheckCalibrationCancel(Worker As BackgroundWorker)
            If (Worker.CancellationPending) Then
                Throw New OperationCanceledException()
            End If
        End Sub

        ''' <summary>
        ''' Takes one measurement with the recipe currently held by RecipeProcessor. It hooks the
        ''' result event, triggers cmdAcquire and waits, then copies the first ROI's data into an
        ''' akx_disp, attaching mLRes to intensity, phase and displacement where present. Throws
        ''' when no result arrives.
        ''' </summary>
        Private Function CalibrationMeasurement() As akx_disp

            Dim rval As akx_disp
            Dim myhook As DFPMeasurementEventTarget = Nothing
            Try

                myhook = New DFPMeasurementEventTarget
                myhook.HookEvents()

                AnalysisEngine.singleton.cmdAcquire()

                If myhook.WaitForResult() Then
                    myhook.UnhookEvents()

                    'move the calibration data for later use
                    rval = New akx_disp(myhook.Result.RecipeResult.OnDemand.Children.Item(0).Data)
                    'should add lres to intensity

                    If rval.intensity IsNot Nothing Then
                        For Each i In rval.intensity
                            i.lres = mLRes
                        Next
                    End If
                    If rval.phase IsNot Nothing Then
                        rval.phase.lres = mLRes
                    End If
                    If rval.disp IsNot Nothing Then
                        rval.disp.lres = mLRes
                    End If

                Else
                    Throw New Exception("Measurement failure, see log.")
                End If

            Finally
                myhook.UnhookEvents()
            End Try

            Return rval

        End Function

    End Class

End Class

Partial Public Class frmCameraSelector

    ''' <summary>
    ''' Serial numbers in the same order as the camera entries in the combo box, so an index from
    ''' the box picks the matching serial.
    ''' </summary>
    Private mCameraSN As List(Of String)
    ''' <summary>
    ''' Rejects a null or empty camera list. The combo box is centered in a 260 by 100 client area,
    ''' so x = 130 - 100 = 30. One entry is added per camera, then Simulated, and the first camera
    ''' starts selected.
    ''' </summary>
    Sub New(ByVal Cameras As List(Of ICameraInfo))

        If Cameras Is Nothing OrElse Cameras.Count = 0 Then
            Throw New Exception("Camera list cannot be empty.")
        End If

        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ClientSize = New Size(260, 100)
        Text = "Select Camera"

        cmbCamera = New ComboBox
        cmbCamera.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCamera.Width = 200
        cmbCamera.Location = New Point(ClientSize.Width / 2 - cmbCamera.Width / 2, ClientSize.Height / 2 - cmbCamera.Height / 2)
        Controls.Add(cmbCamera)

        mCameraSN = New List(Of String)
        For Each c In Cameras
            cmbCamera.Items.Add(c.Item(CameraInfoKey.ModelName) & " (S/N: " & c.Item(CameraInfoKey.SerialNumber) & ")")
            mCameraSN.Add(c.Item(CameraInfoKey.SerialNumber))
        Next

        cmbCamera.Items.Add("Simulated")
        cmbCamera.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Returns Nothing for the Simulated entry and otherwise the serial number at the selected
    ''' index. Simulated is last, so the index of any camera entry stays within mCameraSN.
    ''' </summary>
    ReadOnly Property SelectedCamera() As String
        Get
            If cmbCamera.SelectedItem = "Simulated" Then
                Return Nothing
            Else
                Return mCameraSN(cmbCamera.SelectedIndex)
            End If
        End Get
    End Property

End Class
