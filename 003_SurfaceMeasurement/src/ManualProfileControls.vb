Imports VelmeRel.Engine
Imports VelmeRel.Utility

''' <summary>
''' The panel of the Thermal Profiler's manual mode: the setpoint, Start / Stop, Acquire Now, and
''' an acquisition queued for when the oven reaches the setpoint (or its cancelation). The panel
''' only asks; the profiler acts on the events and calls SetState once the run has started or
''' stopped.
''' </summary>
Public Class ManualProfileControls
    Implements IDisposable

    ''' <summary>
    ''' The panel's own record of the run, which only SetState changes; a Start / Stop click raises
    ''' the event opposite to it and leaves it as it is.
    ''' </summary>
    Public Enum StartStopProfileValue
        StartProfile
        StopProfile
    End Enum

    ''' <summary>
    ''' Each of these is raised from a control's handler, so on the UI thread; a Start click changes
    ''' nothing on the panel until the handler answers with SetState.
    ''' </summary>
    Public Event StartProfiling(ByVal sender As Object)
    Public Event StopProfiling(ByVal sender As Object)
    ''' <summary>
    ''' Raised on every change of the up-down, so each arrow step sends a new Celsius setpoint.
    ''' </summary>
    Public Event SetpointChanged(ByVal sender As Object, ByVal Setpoint As Single_w_temperature)
    Public Event AcquisitionRequested(ByVal sender As Object)
    Public Event QueueAcquisitionAtSetpoint(ByVal sender As Object)
    Public Event CancelQueuedAcquisitionAtSetpoint(ByVal sender As Object)

    Private mPanel As Panel
    Private nudSetpoint As NumericUpDown
    Private btnStartStop As Button
    Private btnAcquireNow As Button
    Private btnQueueAcquisition As Button
    ''' <summary>
    ''' Starts stopped, so only Start can be pressed until SetState(StartProfile).
    ''' </summary>
    Private mState As StartStopProfileValue = StartStopProfileValue.StopProfile
    Private mControlsEnabled As Boolean = True
    ''' <summary>
    ''' True from a queue click until a second click cancels it, the next engine start consumes it,
    ''' or SetState(StopProfile) clears it.
    ''' </summary>
    Private mQueued As Boolean
    ''' <summary>
    ''' Marks the next ANALYSIS_START as the Acquire Now acquisition, so that start does not consume
    ''' a queued one.
    ''' </summary>
    Private mAcquireNowPending As Boolean
    Private mDisposed As Boolean

    Public Sub New()
        mPanel = New Panel With {.Size = New Size(300, 150), .BorderStyle = BorderStyle.FixedSingle}
        mPanel.Controls.Add(New Label With {.Text = "Manual Mode", .AutoSize = True, .Font = New Font(mPanel.Font, FontStyle.Bold), .Location = New Point(10, 10)})
        mPanel.Controls.Add(New Label With {.Text = "Setpoint (°C)", .AutoSize = True, .Location = New Point(10, 42)})
        ' The setpoint is limited to -60 to 350 °C and starts at 25 °C.
        nudSetpoint = New NumericUpDown With {.Minimum = -60, .Maximum = 350, .Value = 25, .Width = 70, .Location = New Point(110, 40)}
        btnStartStop = New Button With {.Text = "Start", .Size = New Size(90, 25), .Location = New Point(196, 38)}
        btnAcquireNow = New Button With {.Text = "Acquire Now", .Size = New Size(276, 25), .Location = New Point(10, 76)}
        btnQueueAcquisition = New Button With {.Text = "Acquire at Setpoint", .Size = New Size(276, 25), .Location = New Point(10, 110)}
        mPanel.Controls.AddRange(New Control() {nudSetpoint, btnStartStop, btnAcquireNow, btnQueueAcquisition})
        AddHandler nudSetpoint.ValueChanged, AddressOf nudSetpoint_ValueChanged
        AddHandler btnStartStop.Click, AddressOf btnStartStop_Click
        AddHandler btnAcquireNow.Click, AddressOf btnAcquireNow_Click
        AddHandler btnQueueAcquisition.Click, AddressOf btnQueueAcquisition_Click
        ' The singleton holds this handler and so keeps the panel reachable; Dispose must remove
        ' it.
        AddHandler EventMgr.singleton.ANALYSIS_START, AddressOf Engine_ANALYSIS_START
        UpdateButtons()
    End Sub

    Public ReadOnly Property Panel As Panel
        Get
            Return mPanel
        End Get
    End Property

    ''' <summary>
    ''' A new Celsius value is built from the up-down on each read.
    ''' </summary>
    Public ReadOnly Property Setpoint As Single_w_temperature
        Get
            Return New Single_w_temperature(CSng(nudSetpoint.Value), units.temperature.celsius)
        End Get
    End Property

    ''' <summary>False while the engine is busy: no acquisition can be asked for and no run started.</summary>
    Public Property ControlsEnabled As Boolean
        Get
            Return mControlsEnabled
        End Get
        Set(value As Boolean)
            mControlsEnabled = value
            UpdateButtons()
        End Set
    End Property

    ''' <summary>Shows the run as started (Stop, acquisitions available) or stopped (Start).</summary>
    Public Sub SetState(ByVal State As StartStopProfileValue)
        mState = State
        If State = StartStopProfileValue.StopProfile Then
            mQueued = False
            mAcquireNowPending = False
        End If
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' For example, while running with the engine busy, Stop stays enabled, Acquire Now is
    ''' disabled, and the queue button stays enabled only when a queue exists, so that it can still
    ''' be canceled.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim running As Boolean = (mState = StartStopProfileValue.StartProfile)
        btnStartStop.Text = If(running, "Stop", "Start")
        ' A running profile can always be stopped, even while the controls are disabled.
        btnStartStop.Enabled = running OrElse mControlsEnabled
        btnAcquireNow.Enabled = running AndAlso mControlsEnabled
        btnQueueAcquisition.Enabled = running AndAlso (mControlsEnabled OrElse mQueued)
        btnQueueAcquisition.Text = If(mQueued, "Cancel Acquisition at Setpoint", "Acquire at Setpoint")
    End Sub

    Private Sub nudSetpoint_ValueChanged(sender As Object, e As EventArgs)
        RaiseEvent SetpointChanged(Me, Setpoint)
    End Sub

    Private Sub btnStartStop_Click(sender As Object, e As EventArgs)
        If mState = StartStopProfileValue.StartProfile Then
            RaiseEvent StopProfiling(Me)
        Else
            RaiseEvent StartProfiling(Me)
        End If
    End Sub

    Private Sub btnAcquireNow_Click(sender As Object, e As EventArgs)
        ' The flag is set before the event, so an engine start that follows the request already
        ' finds it set.
        mAcquireNowPending = True
        RaiseEvent AcquisitionRequested(Me)
    End Sub

    Private Sub btnQueueAcquisition_Click(sender As Object, e As EventArgs)
        ' The button flips at once; the panel does not wait for the handler to confirm the queue
        ' or the cancel.
        mQueued = Not mQueued
        If mQueued Then
            RaiseEvent QueueAcquisitionAtSetpoint(Me)
        Else
            RaiseEvent CancelQueuedAcquisitionAtSetpoint(Me)
        End If
        UpdateButtons()
    End Sub

    ''' <summary>An acquisition that starts while one is queued, and none was asked for now, is the queued one.</summary>
    Private Sub Engine_ANALYSIS_START(ByVal e As EventResult)
        ' BeginInvoke needs a window handle, so starts that arrive after Dispose or before the
        ' panel is shown are dropped.
        If mDisposed OrElse Not mPanel.IsHandleCreated Then Exit Sub
        ' The flags and buttons are only changed on the UI thread, whatever thread the engine
        ' raises the event on.
        mPanel.BeginInvoke(New MethodInvoker(Sub()
                                                 ' Acquire Now comes first: with both flags set, the
                                                 ' first start clears only mAcquireNowPending, and
                                                 ' the next start consumes the queue.
                                                 If mAcquireNowPending Then
                                                     mAcquireNowPending = False
                                                 ElseIf mQueued Then
                                                     mQueued = False
                                                     UpdateButtons()
                                                 End If
                                             End Sub))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call does nothing.
        If mDisposed Then Exit Sub
        mDisposed = True
        RemoveHandler EventMgr.singleton.ANALYSIS_START, AddressOf Engine_ANALYSIS_START
        RemoveHandler nudSetpoint.ValueChanged, AddressOf nudSetpoint_ValueChanged
        RemoveHandler btnStartStop.Click, AddressOf btnStartStop_Click
        RemoveHandler btnAcquireNow.Click, AddressOf btnAcquireNow_Click
        RemoveHandler btnQueueAcquisition.Click, AddressOf btnQueueAcquisition_Click
        ' Disposing the panel also disposes the controls it holds.
        mPanel.Dispose()
    End Sub

End Class
