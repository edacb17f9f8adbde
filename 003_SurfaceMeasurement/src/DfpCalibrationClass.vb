' Two nested wizard panels of the DfpCalibration class. The XY panel finishes a background
' calibration run by reporting either cancellation, an error, or the field of view and lens
' coefficients. It also supplies progress reporting and cancellation checks for the worker, keeps
' the stage heights and calibration target, and runs a single intensity acquisition. The Z setup
' panel builds its own controls in code and keeps each gain or exposure NumericUpDown in step with
' a TrackBar. Those two values are pushed to the camera driver, raising GainChanged or
' ExposureChanged, while the optics height offset stays in its control until read through
' OpticsHeightOffset.
Option Explicit On
Option Strict On
Option Infer On

Imports System.ComponentModel
Imports VelmeRel
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports Atalasoft.dotImage
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Engine
Imports DesignTimeWizard

Partial Public Class DfpCalibration
    Implements IDisposable

    Partial Private Class XyCalibrationWizardPanel
        Inherits WizardPanel

        ''' <summary>
        ''' Signatures for completion and failure notifications; the completion handler receives
        ''' only the sender, while the failure handler also gets the exception that ended the run.
        ''' </summary>
        Public Delegate Sub CompleteEventHandler(sender As Object)
        Public Delegate Sub FailedEventHandler(sender As Object, e As Exception)


        ''' <summary>
        ''' Detaches all three worker handlers before anything else, so attaching them again for a
        ''' later run does not stack a second subscription and fire each handler twice.
        ''' </summary>
        Private Sub mBackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
            RemoveHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
            RemoveHandler mBackgroundWorker.ProgressChanged, AddressOf mBackgroundWorker_ProgressChanged
            RemoveHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
            If e.Cancelled Then
                ' New messages are prepended, so the newest status stays at the top of the details
                ' box.
                Me.txtDetails.Text = "Calibration has been cancelled." + vbCrLf + Me.txtDetails.Text
            ElseIf Not e.Error Is Nothing Then
                ' Only one level of inner exception is shown, e.g. "Error: Measurement failure:
                ' Timeout"; deeper inner exceptions are dropped.
                Dim Msg As String = "Error: " + e.Error.Message
                If Not e.Error.InnerException Is Nothing Then
                    Msg += ": " + e.Error.InnerException.Message
                End If
                Me.txtDetails.Text = Msg + vbCrLf + Me.txtDetails.Text
                RaiseEvent Failed(Me, CType(e.Error, Exception))
            Else
                ' The progress bar is reset only on success; after a cancel or error it keeps its
                ' last position and text.
                mProgressBar.Visible = False
                mProgressBar.Text = String.Empty
                mProgressBar.Value = 0
                ' Field of view is the per-pixel length in millimetres times the camera pixel
                ' count on each axis, e.g. 0.01 mm per pixel × 2048 pixels = "20.48" with two
                ' decimals.
                Dim Coeff As String = "FOV = " & (mLRes.val_as(units.length.millimeter).Width * DriverMgr.singleton.drv_camera.resolution.Width).ToString("F2") & " x " &
                                (mLRes.val_as(units.length.millimeter).Height * DriverMgr.singleton.drv_camera.resolution.Height).ToString("F2") & " mm" & vbLf &
                                "Coeff_CX = " & mXyCalibration.Coeff_CX & vbLf &
                                "Coeff_CY = " & mXyCalibration.Coeff_CY & vbLf &
                                "Coeff_FX = " & mXyCalibration.Coeff_FX & vbLf &
                                "Coeff_FY = " & mXyCalibration.Coeff_FY & vbLf &
                                "Coeff_K1 = " & mXyCalibration.Coeff_K1 & vbLf &
                                "Coeff_K2 = " & mXyCalibration.Coeff_K2 & vbLf &
                                "Coeff_K3 = " & mXyCalibration.Coeff_K3 & vbLf &
                                "Coeff_P1 = " & mXyCalibration.Coeff_P1 & vbLf &
                                "Coeff_P2 = " & mXyCalibration.Coeff_P2
                Me.lblCoefficients.Text = Coeff
                ' The results tab is added only when a run succeeds, then selected so the
                ' coefficients are shown straight away.
                Me.mTabControl.TabPages.Add(Me.tabpageResults)
                Me.mTabControl.SelectedTab = Me.tabpageResults
                Me.lblPostMeasurementInstruction.Visible = True
                ' Raised last, after the results are on screen, so handlers see the finished panel
                ' state.
                RaiseEvent Complete(Me)
            End If
        End Sub

        ''' <summary>
        ''' Carried as the user state of ReportProgress, so the ProgressChanged handler receives the
        ''' log text and step counts along with the percentage.
        ''' </summary>
        Private Class Progress
            Public log As String
            Public numSteps As Integer
            Public currentStep As Integer
            Public Percent As Integer
        End Class

        ''' <summary>
        ''' Cooperative cancellation: the throw unwinds the calibration work on the worker thread.
        ''' It takes effect only where the work calls this between steps.
        ''' </summary>
        Private Sub CheckCalibrationCancel(ByVal Worker As BackgroundWorker)
            If Worker.CancellationPending Then
                Throw New OperationCanceledException()
            End If
        End Sub

        ''' <summary>
        ''' Percent is currentStep × 100 / numSteps, computed in Double and rounded by CInt to even,
        ''' e.g. step 3 of 8 gives 37.5 and then 38. A numSteps of zero gives a non-finite quotient
        ''' that CInt cannot convert.
        ''' </summary>
        Private Sub ReportProgress(ByVal Worker As BackgroundWorker, ByVal Log As String, ByVal currentStep As Integer, numSteps As Integer)
            Dim myProgress As Progress = New Progress()
            myProgress.log = Log
            myProgress.currentStep = currentStep
            myProgress.numSteps = numSteps
            myProgress.Percent = CInt(currentStep * 100 / numSteps)
            LogFile.info("ReportProgress", "currentStep = " & currentStep & ", numSteps = " & numSteps & ", myProgress.Percent = " & myProgress.Percent)
            ' The percentage goes both as the worker's progress value and inside the Progress
            ' object.
            mBackgroundWorker.ReportProgress(myProgress.Percent, myProgress)
        End Sub

        ''' <summary>
        ''' The getter hands back the internal list itself, so a caller's edits change the panel's
        ''' heights directly.
        ''' </summary>
        Public Property MeasurementHeights As List(Of Utility.Single_w_length)
            Get
                Return mStageHeightsFromNominal
            End Get
            Set(ByVal value As List(Of Utility.Single_w_length))
                ' At least three heights are required; a null or shorter list is rejected before
                ' the stored list is touched.
                If value Is Nothing Then Throw New Exception("MeasurementHeights cannot be null")
                If value.Count < 3 Then Throw New Exception("MeasurementHeights list must contain at least 3 elements.")

                ' Sorted ascending by millimetre value whatever unit each entry carries, e.g. 2
                ' mm, -1 mm and 0.5 in become -1 mm, 2 mm, 0.5 in (12.7 mm).
                Dim OrderedList As List(Of Utility.Single_w_length) = value.OrderBy(Function(x) x.val_as(units.length.millimeter)).ToList
                ' The existing list is cleared and refilled with new instances built from each
                ' entry, so later changes to the caller's objects do not reach it.
                mStageHeightsFromNominal.Clear()
                For Each stageHgt As Utility.Single_w_length In OrderedList
                    mStageHeightsFromNominal.Add(New Utility.Single_w_length(stageHgt))
                Next
            End Set
        End Property

        ''' <summary>
        ''' Returns the panel's own calibration object, whose coefficients are the ones shown on the
        ''' results tab.
        ''' </summary>
        Public ReadOnly Property Calibration As XYCalibration
            Get
                Return mXyCalibration
            End Get
        End Property

        ''' <summary>
        ''' Used as a per-pixel length when the field of view is computed on completion.
        ''' </summary>
        Public ReadOnly Property LRes As Utility.SizeF_w_length
            Get
                Return mLRes
            End Get
        End Property

        Public Property CalibrationTarget As XyCalibrationTarget
            Get
                ' Each read returns a new copy, so changing the returned target has no effect
                ' until it is assigned back.
                Return (New XyCalibrationTarget(mCalibrationTarget))
            End Get
            Set(value As XyCalibrationTarget)
                ' The assigned target is copied as well, so the caller keeps no handle on the
                ' stored one.
                If value Is Nothing Then Throw New Exception("CalibrationTarget cannot be null.")
                mCalibrationTarget = New XyCalibrationTarget(value)
            End Set
        End Property

        ''' <summary>
        ''' Runs one acquisition and returns its full-field intensity wrapped in an akx_daq. It
        ''' blocks in WaitForResult until the result arrives, and throws if that wait reports
        ''' failure.
        ''' </summary>
        Private Function CalibrationMeasurement() As akx_daq
            Dim MeasurementEventTarget As DFPMeasurementEventTarget

            Try
                MeasurementEventTarget = New DFPMeasurementEventTarget()
                ' Events are hooked before cmdAcquire is issued, so a result raised quickly is not
                ' missed.
                MeasurementEventTarget.HookEvents()
                AnalysisEngine.singleton.cmdAcquire()
                If MeasurementEventTarget.WaitForResult() = False Then
                    Throw New System.Exception("Measurement failure, see log.")
                End If
                MeasurementEventTarget.UnhookEvents()
                Return New akx_daq(MeasurementEventTarget.Result.Intensity_FullField)
            Finally
                ' Unhooks on every exit path, including the failure throw above, so no
                ' subscription outlives the call.
                MeasurementEventTarget.UnhookEvents()
            End Try
        End Function

    End Class

    Partial Private Class zCalibrationSetup
        Inherits WizardPanel

        Private lblZCalibrationTarget As Label
        Private lblGain As Label

        Private lblExposure As Label
        ''' <summary>
        ''' Divides the driver's ShutterSpeed to get the exposure percentage shown here, and
        ''' multiplies it back when writing.
        ''' </summary>
        Private ScaleFactor As Single

        Private lblOpticsHeightOffset As Label
        ''' <summary>
        ''' The gain or exposure value captured when the box gained focus; both boxes share this
        ''' field, since only one can hold focus at a time.
        ''' </summary>
        Private WorkingNumericUpDownValue As Decimal
        ''' <summary>
        ''' Separate focus-time value for the optics offset box, so its edits never compare against
        ''' the gain or exposure value.
        ''' </summary>
        Private WorkingOpticsStartOffset As Decimal

        ''' <summary>
        ''' Lays out the controls in rows, each 24 px below the previous one. A right-aligned label
        ''' fills the left half, the NumericUpDown sits at the label's right edge, and the TrackBar
        ''' starts 8 px beyond it.
        ''' </summary>
        Public Sub New()
            Me.lblZCalibrationTarget = New Label
            Me.lblZCalibrationTarget.Size = New Size(mPanel.Size.Width, 80)
            Me.lblZCalibrationTarget.TextAlign = ContentAlignment.MiddleCenter
            Me.lblZCalibrationTarget.Text = "Install the Z-Calibration target."
            mPanel.Controls.Add(Me.lblZCalibrationTarget)
            Me.lblZCalibrationTarget.Location = New Point(0, CInt(mPanel.Size.Height / 2 - 120))

            Me.lblGain = New Label
            Me.lblGain.TextAlign = ContentAlignment.MiddleRight
            Me.lblGain.Text = "Gain (%)"
            Me.lblGain.Width = CInt(mPanel.Width / 2)
            Me.lblGain.Location = New Point(0, Me.lblZCalibrationTarget.Bottom + 24)
            mPanel.Controls.Add(Me.lblGain)

            Me.nudGain = New NumericUpDown
            ' Gain starts from the camera's current setting rather than a fixed default.
            Me.nudGain.Value = CDec(DriverMgr.singleton.drv_camera.global_properties("Gain").val)
            AddHandler Me.nudGain.Enter, AddressOf nud_Enter
            AddHandler Me.nudGain.TextChanged, AddressOf nud_TextChanged
            AddHandler Me.nudGain.Validating, AddressOf nud_Validating
            AddHandler Me.nudGain.KeyDown, AddressOf nud_KeyDown
            Me.nudGain.DecimalPlaces = 1
            Me.nudGain.Width = 57
            Me.nudGain.Location = New Point(Me.lblGain.Right, Me.lblGain.Top + 3)
            Me.nudGain.TabIndex = 0
            mPanel.Controls.Add(Me.nudGain)

            Me.tbarGain = New TrackBar
            Me.tbarGain.Size = New Size(150, 45)
            Me.tbarGain.Location = New Point(Me.nudGain.Right + 8, Me.nudGain.Top)
            ' The trackbar runs 0 to 1000 in tenths of a percent, so a gain of 45.3 maps to 453.
            Me.tbarGain.Maximum = 1000
            Me.tbarGain.TabIndex = 1
            Me.tbarGain.TickStyle = TickStyle.None
            Me.tbarGain.Value = CInt(Me.nudGain.Value * 10)
            AddHandler Me.tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
            mPanel.Controls.Add(Me.tbarGain)
            ' Keeps the 45-pixel-tall trackbar behind the other controls wherever they overlap.
            Me.tbarGain.SendToBack()

            Me.ScaleFactor = frmCameraControl.BrightnessParameter_ScaleFactor
            ' Converts the driver's ShutterSpeed to a percentage, e.g. 5000 with a scale factor of
            ' 200 gives 25.
            Dim shutterSpeed As Single = CSng(CDbl(DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").val) / ScaleFactor)
            Me.lblExposure = New Label
            Me.lblExposure.TextAlign = ContentAlignment.MiddleRight
            Me.lblExposure.Text = "Exposure (%)"
            Me.lblExposure.Width = CInt(mPanel.Width / 2)
            Me.lblExposure.Location = New Point(0, Me.lblGain.Bottom + 24)
            mPanel.Controls.Add(Me.lblExposure)

            Me.nudExposure = New NumericUpDown
            Me.nudExposure.Value = CDec(shutterSpeed)
            AddHandler Me.nudExposure.Enter, AddressOf nud_Enter
            AddHandler Me.nudExposure.TextChanged, AddressOf nud_TextChanged
            AddHandler Me.nudExposure.Validating, AddressOf nud_Validating
            AddHandler Me.nudExposure.KeyDown, AddressOf nud_KeyDown
            Me.nudExposure.DecimalPlaces = 2
            Me.nudExposure.Width = 57
            Me.nudExposure.Location = New Point(Me.lblExposure.Right, Me.lblExposure.Top + 3)
            Me.nudExposure.TabIndex = 0
            mPanel.Controls.Add(Me.nudExposure)

            Me.tbarExposure = New TrackBar
            Me.tbarExposure.Size = New Size(150, 45)
            Me.tbarExposure.Location = New Point(Me.nudExposure.Right + 8, Me.nudExposure.Top)
            Me.tbarExposure.Maximum = 1000
            Me.tbarExposure.TabIndex = 3
            Me.tbarExposure.TickStyle = TickStyle.None
            ' The shutter percentage is scaled to tenths, like the gain trackbar.
            Me.tbarExposure.Value = CInt(shutterSpeed * 10)
            AddHandler Me.tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
            mPanel.Controls.Add(Me.tbarExposure)
            Me.tbarExposure.SendToBack()

            Me.lblOpticsHeightOffset = New Label
            Me.lblOpticsHeightOffset.TextAlign = ContentAlignment.MiddleRight
            Me.lblOpticsHeightOffset.Text = "Optics Height Offset (mm)"
            Me.lblOpticsHeightOffset.Width = CInt(mPanel.Width / 2)
            Me.lblOpticsHeightOffset.Location = New Point(0, Me.lblExposure.Bottom + 24)
            mPanel.Controls.Add(Me.lblOpticsHeightOffset)

            Me.nudOpticsHeightOffset = New NumericUpDown
            ' The offset is limited to ±12.75 mm in hundredths. These bounds also govern the
            ' OpticsHeightOffset setter's range check.
            Me.nudOpticsHeightOffset.Minimum = CDec(New Decimal(-12.75))
            Me.nudOpticsHeightOffset.Maximum = CDec(New Decimal(12.75))
            Me.nudOpticsHeightOffset.Value = CDec(New Decimal(4.76))
            ' The offset box has its own handlers, which neither touch the camera nor raise
            ' events.
            AddHandler Me.nudOpticsHeightOffset.Enter, AddressOf nudOpticsHeightOffset_Enter
            AddHandler Me.nudOpticsHeightOffset.TextChanged, AddressOf nudOpticsHeightOffset_TextChanged
            AddHandler Me.nudOpticsHeightOffset.Validating, AddressOf nudOpticsHeightOffset_Validating
            AddHandler Me.nudOpticsHeightOffset.KeyDown, AddressOf nudOpticsHeightOffset_KeyDown
            Me.nudOpticsHeightOffset.DecimalPlaces = 2
            Me.nudOpticsHeightOffset.Width = 57
            Me.nudOpticsHeightOffset.Location = New Point(Me.lblOpticsHeightOffset.Right, Me.lblOpticsHeightOffset.Top + 3)
            Me.nudOpticsHeightOffset.TabIndex = 4
            mPanel.Controls.Add(Me.nudOpticsHeightOffset)
        End Sub

        Public Event ExposureChanged As ExposureChangedEventHandler
        Public Event GainChanged As GainChangedEventHandler

        ''' <summary>
        ''' The setter accepts only 0 to 100. The gain is rounded through the trackbar's tenths,
        ''' e.g. 37.46 becomes 374.6, then CInt gives 375 and 37.5. It does not call UpdateGain, so
        ''' the camera keeps its current gain.
        ''' </summary>
        Public Property Gain As Single
            Get
                Return CSng(Me.nudGain.Value)
            End Get
            Set(value As Single)
                If value < 0 Or value > 100 Then
                    Throw New Exception("Invalid 'Gain': Allowable range is 0.0 - 100.0")
                End If
                ' Handlers are detached while the controls are set, so this programmatic change
                ' does not run validation or echo back through the trackbar handler.
                RemoveHandler Me.nudGain.TextChanged, AddressOf nud_TextChanged
                RemoveHandler Me.nudGain.Validating, AddressOf nud_Validating
                RemoveHandler Me.tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
                Me.tbarGain.Value = CInt(value * 10)
                Me.nudGain.Value = CDec((Me.tbarGain.Value / 10).ToString("F1"))
                AddHandler Me.nudGain.TextChanged, AddressOf nud_TextChanged
                AddHandler Me.nudGain.Validating, AddressOf nud_Validating
                AddHandler Me.tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
            End Set
        End Property

        Private Sub tbarGain_ValueChanged(sender As Object, e As EventArgs)
            ' Acts only when the user moves the trackbar. nud_Validating sets the trackbar while
            ' the box has focus, and this check keeps that from writing the camera a second time.
            If Me.tbarGain.Focused Then
                Me.nudGain.Value = CDec((Me.tbarGain.Value / 10).ToString("F1"))
                UpdateGain(CSng(Me.nudGain.Value))
            End If
        End Sub

        ''' <summary>
        ''' Writes the camera gain before raising GainChanged, so listeners see a value already
        ''' applied.
        ''' </summary>
        Private Sub UpdateGain(value As Single)
            If value < 0 Or value > 100 Then
                Throw New Exception("Value allowable range is 0-100")
            End If
            DriverMgr.singleton.drv_camera.global_properties("Gain").set(value)
            RaiseEvent GainChanged(Me, value)
        End Sub

        ''' <summary>
        ''' Same scheme as Gain. Although the box shows two decimals, a value set here is rounded to
        ''' one decimal through the trackbar.
        ''' </summary>
        Public Property Exposure As Single
            Get
                Return CSng(Me.nudExposure.Value)
            End Get
            Set(value As Single)
                If value < 0 Or value > 100 Then
                    Throw New Exception("Invalid 'Exposure': Allowable range is 0.0 - 100.0")
                End If
                RemoveHandler Me.nudExposure.TextChanged, AddressOf nud_TextChanged
                RemoveHandler Me.nudExposure.Validating, AddressOf nud_Validating
                RemoveHandler Me.tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
                Me.tbarExposure.Value = CInt(value * 10)
                Me.nudExposure.Value = CDec((Me.tbarExposure.Value / 10).ToString("F1"))
                AddHandler Me.nudExposure.TextChanged, AddressOf nud_TextChanged
                AddHandler Me.nudExposure.Validating, AddressOf nud_Validating
                AddHandler Me.tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
            End Set
        End Property

        Private Sub tbarExposure_ValueChanged(sender As Object, e As EventArgs)
            If Me.tbarExposure.Focused Then
                Me.nudExposure.Value = CDec((Me.tbarExposure.Value / 10).ToString("F1"))
                UpdateExposure(CSng(Me.nudExposure.Value))
            End If
        End Sub

        Private Sub UpdateExposure(value As Single)
            If value < 0 Or value > 100 Then
                Throw New Exception("Value allowable range is 0-100")
            End If
            ' The driver receives the percentage times the scale factor, e.g. 25% × 200 = 5000.
            DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").set(value * ScaleFactor)
            RaiseEvent ExposureChanged(Me, value)
        End Sub

        ''' <summary>
        ''' Records the value at focus for later comparison and selects all the text, so typing
        ''' replaces the old number.
        ''' </summary>
        Private Sub nud_Enter(sender As Object, e As EventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            Me.WorkingNumericUpDownValue = CDec(nud.Text)
            nud.Select(0, nud.Text.Length)
        End Sub

        Private Sub nud_TextChanged(sender As Object, e As EventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            ' Yellow marks an uncommitted edit: the box has focus and its text no longer matches
            ' the value captured on entry.
            If (nud.Focused And Not (Me.WorkingNumericUpDownValue.ToString() = nud.Text)) Then
                nud.BackColor = Color.Yellow
            Else
                nud.BackColor = Color.White
            End If
        End Sub

        Private Sub nud_KeyDown(sender As Object, e As KeyEventArgs)
            ' Enter commits through the same validation path without the box losing focus.
            If e.KeyCode = Keys.Enter Then
                Dim nud As NumericUpDown = CType(sender, NumericUpDown)
                Me.nud_Validating(sender, New System.ComponentModel.CancelEventArgs)
            End If
        End Sub

        ''' <summary>
        ''' Rounds the typed text to the box's decimal places, e.g. 12.346 with two places gives
        ''' 12.35. An unchanged value returns early with no camera write. Out-of-range values are
        ''' clamped to the box limits. Non-numeric text is discarded and the box's existing Value is
        ''' kept.
        ''' </summary>
        Private Sub nud_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            nud.BackColor = Color.White
            If IsNumeric(nud.Text) Then
                Dim enteredValue As Decimal = CDec(CDec(nud.Text).ToString("F" & nud.DecimalPlaces))
                If enteredValue = Me.WorkingNumericUpDownValue Then
                    nud.BackColor = Color.White
                    Return
                ElseIf enteredValue < nud.Minimum Then
                    nud.Value = nud.Minimum
                ElseIf enteredValue > nud.Maximum Then
                    nud.Value = nud.Maximum
                ElseIf enteredValue <> CDec(nud.Text) Or enteredValue <> nud.Value Then
                    nud.Value = enteredValue
                End If
            End If
            ' Rewrites the text from Value so the display shows the accepted number, then makes it
            ' the new baseline for the yellow marking.
            nud.Text = CStr(nud.Value)
            nud.BackColor = Color.White
            Me.WorkingNumericUpDownValue = nud.Value
            If (nud Is Me.nudExposure) Then
                ' The trackbar is moved while the box still has focus, so its ValueChanged handler
                ' skips. The camera is then written once here, e.g. 33.33% becomes 333 on the
                ' trackbar.
                Me.tbarExposure.Value = CInt(Me.nudExposure.Value * 10)
                Me.UpdateExposure(CSng(Me.nudExposure.Value))
            ElseIf (nud Is Me.nudGain) Then
                Me.tbarGain.Value = CInt(Me.nudGain.Value * 10)
                Me.UpdateGain(CSng(Me.nudGain.Value))
            End If
        End Sub

        Private Sub nudOpticsHeightOffset_Enter(sender As Object, e As EventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            ' Captures the offset at focus and selects all text, mirroring the gain and exposure
            ' boxes.
            Me.WorkingOpticsStartOffset = CDec(nud.Text)
            nud.Select(0, nud.Text.Length)
        End Sub

        Private Sub nudOpticsHeightOffset_TextChanged(sender As Object, e As EventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            ' Yellow while focused with text differing from the offset captured on entry.
            If (nud.Focused And Not (Me.WorkingOpticsStartOffset.ToString() = nud.Text)) Then
                nud.BackColor = Color.Yellow
            Else
                nud.BackColor = Color.White
            End If
        End Sub

        Private Sub nudOpticsHeightOffset_KeyDown(sender As Object, e As KeyEventArgs)
            ' Enter commits the offset without leaving the box.
            If e.KeyCode = Keys.Enter Then
                Dim nud As NumericUpDown = CType(sender, NumericUpDown)
                nudOpticsHeightOffset_Validating(sender, New System.ComponentModel.CancelEventArgs)
            End If
        End Sub

        ''' <summary>
        ''' Same rounding, clamping and early return as nud_Validating. Only the box and its
        ''' baseline are updated; nothing is sent to the camera.
        ''' </summary>
        Private Sub nudOpticsHeightOffset_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            nud.BackColor = Color.White
            If IsNumeric(nud.Text) Then
                Dim enteredValue As Decimal = CDec(CDec(nud.Text).ToString("F" & nud.DecimalPlaces))
                If enteredValue = Me.WorkingOpticsStartOffset Then
                    nud.BackColor = Color.White
                    Return
                ElseIf enteredValue < nud.Minimum Then
                    nud.Value = nud.Minimum
                ElseIf enteredValue > nud.Maximum Then
                    nud.Value = nud.Maximum
                ElseIf enteredValue <> CDec(nud.Text) Or enteredValue <> nud.Value Then
                    nud.Value = enteredValue
                End If
            End If
            nud.Text = CStr(nud.Value)
            nud.BackColor = Color.White
            Me.WorkingOpticsStartOffset = nud.Value
        End Sub
        ''' <summary>
        ''' The getter builds a new millimetre length from the box. The setter converts any unit to
        ''' millimetres, rejects values outside the box limits, and rounds to two decimals, e.g. 0.1
        ''' in becomes 2.54 mm.
        ''' </summary>
        Public Property OpticsHeightOffset As Utility.Single_w_length
            Get
                Return New Utility.Single_w_length(CSng(Me.nudOpticsHeightOffset.Value), units.length.millimeter)
            End Get
            Set(value As Utility.Single_w_length)
                If value Is Nothing Then
                    Throw New Exception("OpticsHeightOffset cannot be null.")
                End If
                Dim mmVal As Single = value.val_as(units.length.millimeter)
                If mmVal < CSng(Me.nudOpticsHeightOffset.Minimum) Or mmVal > CSng(Me.nudOpticsHeightOffset.Maximum) Then
                    Throw New Exception("Invalid 'OpticsHeightOffset': Allowable range is " & CStr(Me.nudOpticsHeightOffset.Minimum) & " to " & CStr(Me.nudOpticsHeightOffset.Maximum))
                End If
                Me.nudOpticsHeightOffset.Value = CDec(mmVal.ToString("F" & Me.nudOpticsHeightOffset.DecimalPlaces))
            End Set
        End Property
    End Class

End Class
