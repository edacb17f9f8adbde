' Drives a single-axis loader on a serial smart motor between an unload sensor and a load sensor,
' and builds the small WinForms panel that operates it. Load and Unload first make sure the axis
' is at the unload sensor, hunting there slowly under a 90-second timeout when it is not. Load
' then runs a fast travel move, and the Moved callback switches to a slow creep toward the
' destination sensor. The LimitTripped callback finishes each move: it backs 12 mm off the sensor,
' updates the encoder repeatability readout and raises LoaderMoveEnd. Motor and timer callbacks
' are marshalled onto the panel's UI thread, and the Load/Unload button caption doubles as the
' direction state. The blocking variants pump messages until the Moving flag or the hunt timer is
' cleared.
Imports Velmerel.StudioControls
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel
Imports VelmeRel.Engine
Imports VelmeRel.MotionSystems
Imports VelmeRel.Utility

''' <summary>
''' Each instance creates its own SingleAxisAnimatics on COM4, so the motion state kept here
''' (Moving, LoadAfterLimitHunt, the hunt timer) belongs to that one axis.
''' </summary>
Public Class ModuleLoaderControls
#Region " Private Members "
    Private mPanel As Panel
    ''' <summary>
    ''' Set True only at the end of the constructor, so Initialized reports that the whole panel and
    ''' motor setup ran.
    ''' </summary>
    Private mInitialized As Boolean
    ''' <summary>
    ''' Created hidden, with 36-point text, and exposed through LoadUnloadProgressIndicator.
    ''' </summary>
    Private mLoadUnloadProgressIndicator As Controls.AlwaysEnabledLabel
    Private lblTravelDistance As Label
    ''' <summary>
    ''' The NumericUpDown fields stay Nothing unless the constructor gets IncludeConfiguration True;
    ''' each move method then falls back to the matching m default field.
    ''' </summary>
    Private nudTravelDistance As NumericUpDown
    Private lblTravelAcceleration As Label
    Private nudTravelAcceleration As NumericUpDown
    Private lblTravelSpeed As Label
    Private nudTravelSpeed As NumericUpDown
    Private lblHuntSpeed As Label
    Private nudHuntSpeed As NumericUpDown
    Private lblHuntAcceleration As Label
    Private nudHuntAcceleration As NumericUpDown
    Private btnLoadUnload As Button
    Private btnReleaseBrake As Button
    ''' <summary>
    ''' True when a non-blocking Load had to hunt for the unload sensor first; the LimitTripped
    ''' handler then calls Load again once that sensor is reached. Unload always clears it.
    ''' </summary>
    Private LoadAfterLimitHunt As Boolean
    ''' <summary>
    ''' One-shot timeout for a hunt to the unload sensor. Its Enabled flag also marks a hunt in
    ''' progress for WaitForLimitHunt and the LimitTripped handler.
    ''' </summary>
    Private LimitHuntTimer As System.Timers.Timer
    Private mSingleAxisAnimatics As SingleAxisAnimatics
    Private mLeadscrew As Leadscrew
    ''' <summary>
    ''' Defaults used when no configuration controls exist. All are in millimetres, and the travel
    ''' distance must stay within TravelDistanceAllowableRange (12 to 500 mm).
    ''' </summary>
    Private mTravelDistance As New Utility.Single_w_length(400.0F, Utility.units.length.millimeter)
    Private TravelDistanceAllowableRange As New Utility.MinMax_t(12.0F, 500.0F, Utility.units.length.millimeter)
    Private mTravelAcceleration As New Utility.Single_w_length(200.0F, Utility.units.length.millimeter)
    Private mTravelSpeed As New Utility.Single_w_length(300.0F, Utility.units.length.millimeter)
    Private mLimitHuntAcceleration As New Utility.Single_w_length(5.0F, Utility.units.length.millimeter)
    Private mLimitHuntSpeed As New Utility.Single_w_length(10.0F, Utility.units.length.millimeter)
    ''' <summary>
    ''' Set True after a travel move is commanded and cleared in the LimitTripped handler's Finally;
    ''' the blocking Load and Unload loops wait on it.
    ''' </summary>
    Private Moving As Boolean
    ''' <summary>
    ''' Value the focused NumericUpDown held on entry, used to mark edits in yellow and to skip
    ''' validation when nothing changed. It is stored as an Integer, so a fractional entry value is
    ''' rounded.
    ''' </summary>
    Private WorkingNumericUpDownValue As Integer
    Private mMutex As New System.Threading.Mutex
    Private mPollButtons As Boolean
    Private LastEStopState As Boolean
    Private LastStartButtonState As Boolean
    ''' <summary>
    ''' Encoder position when the last travel move began; the LimitTripped handler measures the move
    ''' length from it.
    ''' </summary>
    Private MoveStartEncoderValue As Integer
    ''' <summary>
    ''' Length in encoder counts of the previous completed move, with zero meaning there was none;
    ''' MaxDeltaCounts keeps the largest difference seen between consecutive moves.
    ''' </summary>
    Private LastMoveEncoderCounts As Integer
    Private MaxDeltaCounts As Integer
    Private lblMaxDeltaEncoder As Label
    Private btnResetMaxDeltaEncoder As Button
    ''' <summary>
    ''' Selects which limit input marks the load end (In3 here), and so which way Load and Unload
    ''' drive; each direction choice below branches on it.
    ''' </summary>
    Private mLoadLimit As MotionSystems.IMotionSystem.LimitValue
#End Region


#Region " Event:LoaderMoveStart "
    ''' <summary>
    ''' Raised after a travel move is commanded, with the intended destination.
    ''' </summary>
    Public Event LoaderMoveStart(ByVal sender As Object, ByVal Destination As LoaderPositionValue)
#End Region

#Region " Event:LoaderMoveEnd "
    ''' <summary>
    ''' Raised on the UI thread when a move or a hunt finishes; Destination is Unknown when the hunt
    ''' timed out.
    ''' </summary>
    Public Event LoaderMoveEnd(ByVal sender As Object, ByVal Destination As LoaderPositionValue)
#End Region

#Region " Event:LoaderSeekingUnloadPosition '"
    ''' <summary>
    ''' Raised each time FindUnloadLimit starts a slow hunt toward the unload sensor.
    ''' </summary>
    Public Event LoaderSeekingUnloadPosition(ByVal sender As Object)
#End Region

#Region " Property:Initialized "
    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mInitialized
        End Get
    End Property
#End Region

#Region " Initialization "
    ''' <summary>
    ''' Creates the motor link and the panel. The motor is set up on COM4 at 9600 baud with address
    ''' 1 and limit input In3, and the leadscrew spans 12 to 500 mm. Each control is centred
    ''' horizontally in the 190-pixel panel and stacked below the previous one. With
    ''' IncludeConfiguration False only the two buttons are built, and the panel ends 16 pixels
    ''' below the brake button.
    ''' </summary>
    Public Sub New(ByVal IncludeConfiguration As Boolean)
        mLoadUnloadProgressIndicator = New Controls.AlwaysEnabledLabel
        mLoadUnloadProgressIndicator.Font = New Font(mLoadUnloadProgressIndicator.Font.FontFamily, 36.0F)
        mLoadUnloadProgressIndicator.AutoSize = True
        mLoadUnloadProgressIndicator.Padding = New Padding(0, 0, 0, 8)
        mLoadUnloadProgressIndicator.Visible = False
        ' AutoReset False gives each hunt a single 90-second timeout (90000 ms); only
        ' FindUnloadLimit starts the timer.
        LimitHuntTimer = New System.Timers.Timer
        LimitHuntTimer.AutoReset = False
        AddHandler LimitHuntTimer.Elapsed, AddressOf LimitHuntTimer_Elapsed
        LimitHuntTimer.Interval = 90000
        mLeadscrew = New Leadscrew(Leadscrew.ExtensionValue.P40X12, New Utility.Single_w_length(12.0F, Utility.units.length.millimeter), New Utility.Single_w_length(500.0F, Utility.units.length.millimeter))
        mSingleAxisAnimatics = New MotionSystems.SingleAxisAnimatics("COM4", AnimaticsSmartMotor.BaudRateValue.BR9600, 1, AnimaticsSmartMotor.LimitInputValue.In3, mLeadscrew)
        AddHandler mSingleAxisAnimatics.LimitTripped, AddressOf Me.mSingleAxisAnimatics_LimitTripped
        AddHandler mSingleAxisAnimatics.Moved, AddressOf mSingleAxisAnimatics_Moved
        mLoadLimit = MotionSystems.IMotionSystem.LimitValue.In3
        mPanel = New Panel()
        mPanel.Width = 190
        mPanel.BackColor = Color.LightGray
        btnLoadUnload = New Button
        btnLoadUnload.Size = New Size(93, 36)
        AddHandler btnLoadUnload.Click, AddressOf btnLoadUnload_Click
        ' Centring example: 190 / 2 - 93 / 2 = 48.5, which CType to Integer rounds to even, giving
        ' x = 48.
        btnLoadUnload.Text = "Load" : mPanel.Controls.Add(btnLoadUnload) : btnLoadUnload.Location = New Point(CType(mPanel.Width / 2 - btnLoadUnload.Width / 2, Integer), 12)
        btnReleaseBrake = New Button
        btnReleaseBrake.Size = New Size(93, 36)
        AddHandler btnReleaseBrake.Click, AddressOf btnReleaseBrake_Click
        btnReleaseBrake.Text = "Release Brake" : mPanel.Controls.Add(btnReleaseBrake) : btnReleaseBrake.Location = New Point(CType(mPanel.Width / 2 - btnReleaseBrake.Width / 2, Integer), btnLoadUnload.Bottom + 12)
        mPanel.Height = btnReleaseBrake.Bottom + 16
        ' Each NumericUpDown gets the same four handlers, which together provide yellow
        ' highlighting of uncommitted edits and commit-on-Enter.
        If IncludeConfiguration Then
            lblTravelDistance = New Label
            lblTravelDistance.Text = "Travel Distance (mm)"
            lblTravelDistance.AutoSize = True
            mPanel.Controls.Add(lblTravelDistance)
            lblTravelDistance.Location = New Point(CType(mPanel.Width / 2 - lblTravelDistance.Width / 2, Integer), btnReleaseBrake.Bottom + 12)
            nudTravelDistance = New NumericUpDown
            AddHandler nudTravelDistance.Enter, AddressOf NumericUpDown_Enter
            AddHandler nudTravelDistance.TextChanged, AddressOf NumericUpDown_TextChanged
            AddHandler nudTravelDistance.KeyDown, AddressOf NumericUpDown_KeyDown
            AddHandler nudTravelDistance.Validating, AddressOf NumericUpDown_Validating
            ' The distance box takes its limits from TravelDistanceAllowableRange, so the box and
            ' the TravelDistance setter enforce the same 12 to 500 mm range.
            nudTravelDistance.Minimum = CType(TravelDistanceAllowableRange.Min.val_as(Utility.units.length.millimeter), Decimal)
            nudTravelDistance.Maximum = CType(TravelDistanceAllowableRange.Max.val_as(Utility.units.length.millimeter), Decimal)
            nudTravelDistance.Value = CType(mTravelDistance.val, Decimal)
            nudTravelDistance.Width = 50
            mPanel.Controls.Add(nudTravelDistance)
            nudTravelDistance.Location = New Point(CType(mPanel.Width / 2 - nudTravelDistance.Width / 2, Integer), lblTravelDistance.Bottom + 2)

            lblTravelAcceleration = New Label
            lblTravelAcceleration.Text = "Travel Accel (mm/s2)"
            lblTravelAcceleration.AutoSize = True
            mPanel.Controls.Add(lblTravelAcceleration)
            lblTravelAcceleration.Location = New Point(CType(mPanel.Width / 2 - lblTravelAcceleration.Width / 2, Integer), nudTravelDistance.Bottom + 12)
            nudTravelAcceleration = New NumericUpDown
            AddHandler nudTravelAcceleration.Enter, AddressOf NumericUpDown_Enter
            AddHandler nudTravelAcceleration.TextChanged, AddressOf NumericUpDown_TextChanged
            AddHandler nudTravelAcceleration.KeyDown, AddressOf NumericUpDown_KeyDown
            AddHandler nudTravelAcceleration.Validating, AddressOf NumericUpDown_Validating
            ' The setter properties further down read these Minimum and Maximum values back as
            ' their allowed range.
            nudTravelAcceleration.Minimum = 32
            nudTravelAcceleration.Maximum = 600
            nudTravelAcceleration.Value = CType(mTravelAcceleration.val, Decimal)
            nudTravelAcceleration.Width = 50
            mPanel.Controls.Add(nudTravelAcceleration)
            nudTravelAcceleration.Location = New Point(CType(mPanel.Width / 2 - nudTravelAcceleration.Width / 2, Integer), lblTravelAcceleration.Bottom + 2)

            lblTravelSpeed = New Label
            lblTravelSpeed.Text = "Travel Speed (mm/s)"
            lblTravelSpeed.AutoSize = True
            mPanel.Controls.Add(lblTravelSpeed)
            lblTravelSpeed.Location = New Point(CType(mPanel.Width / 2 - lblTravelSpeed.Width / 2, Integer), nudTravelAcceleration.Bottom + 12)
            nudTravelSpeed = New NumericUpDown
            AddHandler nudTravelSpeed.Enter, AddressOf NumericUpDown_Enter
            AddHandler nudTravelSpeed.TextChanged, AddressOf NumericUpDown_TextChanged
            AddHandler nudTravelSpeed.KeyDown, AddressOf NumericUpDown_KeyDown
            AddHandler nudTravelSpeed.Validating, AddressOf NumericUpDown_Validating
            nudTravelSpeed.Minimum = 1
            nudTravelSpeed.Maximum = 800
            nudTravelSpeed.Width = 50
            nudTravelSpeed.Value = CType(mTravelSpeed.val, Decimal)
            mPanel.Controls.Add(nudTravelSpeed)
            nudTravelSpeed.Location = New Point(CType(mPanel.Width / 2 - nudTravelSpeed.Width / 2, Integer), lblTravelSpeed.Bottom + 2)

            lblHuntAcceleration = New Label
            lblHuntAcceleration.Text = "Hunt Accel (mm/s2)"
            lblHuntAcceleration.AutoSize = True
            mPanel.Controls.Add(lblHuntAcceleration)
            lblHuntAcceleration.Location = New Point(CType(mPanel.Width / 2 - lblHuntAcceleration.Width / 2, Integer), nudTravelSpeed.Bottom + 12)
            nudHuntAcceleration = New NumericUpDown
            AddHandler nudHuntAcceleration.Enter, AddressOf NumericUpDown_Enter
            AddHandler nudHuntAcceleration.TextChanged, AddressOf NumericUpDown_TextChanged
            AddHandler nudHuntAcceleration.KeyDown, AddressOf NumericUpDown_KeyDown
            AddHandler nudHuntAcceleration.Validating, AddressOf NumericUpDown_Validating
            nudHuntAcceleration.Minimum = 3
            nudHuntAcceleration.Maximum = 600
            nudHuntAcceleration.Value = CType(mLimitHuntAcceleration.val, Decimal)
            nudHuntAcceleration.Width = 50
            mPanel.Controls.Add(nudHuntAcceleration)
            nudHuntAcceleration.Location = New Point(CType(mPanel.Width / 2 - nudHuntAcceleration.Width / 2, Integer), lblHuntAcceleration.Bottom + 2)

            lblHuntSpeed = New Label
            lblHuntSpeed.Text = "Hunt Speed (mm/s)"
            lblHuntSpeed.AutoSize = True
            mPanel.Controls.Add(lblHuntSpeed)
            lblHuntSpeed.Location = New Point(CType(mPanel.Width / 2 - lblHuntSpeed.Width / 2, Integer), nudHuntAcceleration.Bottom + 12)
            nudHuntSpeed = New NumericUpDown
            AddHandler nudHuntSpeed.Enter, AddressOf NumericUpDown_Enter
            AddHandler nudHuntSpeed.TextChanged, AddressOf NumericUpDown_TextChanged
            AddHandler nudHuntSpeed.KeyDown, AddressOf NumericUpDown_KeyDown
            AddHandler nudHuntSpeed.Validating, AddressOf NumericUpDown_Validating
            nudHuntSpeed.Minimum = 1
            nudHuntSpeed.Maximum = 800
            nudHuntSpeed.Value = CType(mLimitHuntSpeed.val, Decimal)
            nudHuntSpeed.Width = 50
            mPanel.Controls.Add(nudHuntSpeed)
            nudHuntSpeed.Location = New Point(CType(mPanel.Width / 2 - nudHuntSpeed.Width / 2, Integer), lblHuntSpeed.Bottom + 2)

            ' Shows the largest change in measured move length between consecutive moves. It is
            ' only built with configuration, and the LimitTripped handler skips the measurement
            ' when it is absent.
            lblMaxDeltaEncoder = New Label
            lblMaxDeltaEncoder.Text = "Max Enc Del: n/a"
            lblMaxDeltaEncoder.TextAlign = ContentAlignment.MiddleCenter
            lblMaxDeltaEncoder.Width = mPanel.Width
            lblMaxDeltaEncoder.Location = New Point(0, nudHuntSpeed.Bottom + 12)
            mPanel.Controls.Add(lblMaxDeltaEncoder)
            btnResetMaxDeltaEncoder = New Button
            AddHandler btnResetMaxDeltaEncoder.Click, AddressOf btnResetMaxDeltaEncoder_Click
            btnResetMaxDeltaEncoder.Text = "Reset"
            btnResetMaxDeltaEncoder.Size = New Size(93, 20)
            btnResetMaxDeltaEncoder.Location = New Point(CType(mPanel.Width / 2 - btnResetMaxDeltaEncoder.Width / 2, Integer), lblMaxDeltaEncoder.Bottom + 4)
            mPanel.Controls.Add(btnResetMaxDeltaEncoder)
            mPanel.Height = btnResetMaxDeltaEncoder.Bottom + 16
        End If
        mInitialized = True
    End Sub
#End Region

#Region " Property:LoadUnloadProgressIndicator "
    Public ReadOnly Property LoadUnloadProgressIndicator() As Controls.AlwaysEnabledLabel
        Get
            Return mLoadUnloadProgressIndicator
        End Get
    End Property
#End Region

#Region " Property:Control "
    ''' <summary>
    ''' The panel is also the target of Invoke and BeginInvoke for every motor and timer callback,
    ''' so its window handle must exist before any move is started.
    ''' </summary>
    Public ReadOnly Property Control() As Panel
        Get
            Return mPanel
        End Get
    End Property
#End Region

#Region " Property:Enabled "
    ''' <summary>
    ''' Disabling the panel disables all of its child controls together.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return mPanel.Enabled
        End Get
        Set(ByVal value As Boolean)
            mPanel.Enabled = value
        End Set
    End Property
#End Region

#Region " Event:btnLoadUnload_Click "
    ''' <summary>
    ''' Acts only when no ThermalProfiler is running and the AnalysisEngine is idle; otherwise the
    ''' click is ignored. The caption decides the direction: "Load" loads, anything else unloads,
    ''' and the caption flips only when a move completes.
    ''' </summary>
    Private Sub btnLoadUnload_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If ThermalProfiler.singleton Is Nothing OrElse Not ThermalProfiler.singleton.IsRunning Then
            If AnalysisEngine.singleton.state = AnalysisEngine.State_t.Idle Then
                If btnLoadUnload.Text = "Load" Then
                    Me.Load()
                Else
                    Me.Unload()
                End If
            End If
        End If
    End Sub
#End Region

#Region " Event:btnReleaseBrake_Click "
    ''' <summary>
    ''' Under the same guards, applies the low-torque brake and switches the servo off. The button
    ''' stays disabled until a completed move or ResetControls enables it again.
    ''' </summary>
    Private Sub btnReleaseBrake_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If ThermalProfiler.singleton Is Nothing OrElse Not ThermalProfiler.singleton.IsRunning Then
            If AnalysisEngine.singleton.state = AnalysisEngine.State_t.Idle Then
                btnReleaseBrake.Enabled = False
                MotorServoEnabled(False)
            End If
        End If
    End Sub
#End Region

#Region " Event:btnResetMaxDeltaEncoder_Click "
    ''' <summary>
    ''' Clears the repeatability statistics. The next completed move only records a baseline length,
    ''' and the one after it produces the first delta.
    ''' </summary>
    Private Sub btnResetMaxDeltaEncoder_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        LastMoveEncoderCounts = 0
        MaxDeltaCounts = 0
        lblMaxDeltaEncoder.Text = "Max Enc Del: n/a"
    End Sub
#End Region

#Region " Method:ResetControls "
    ''' <summary>
    ''' Cancels any pending hunt timeout, enables both buttons, sets the caption so the next click
    ''' unloads, and re-engages the servo.
    ''' </summary>
    Public Sub ResetControls()
        LimitHuntTimer.Enabled = False
        btnLoadUnload.Enabled = True
        btnReleaseBrake.Enabled = True
        btnLoadUnload.Text = "Unload"
        MotorServoEnabled(True)
    End Sub
#End Region

#Region " Method:Load "
    Public Sub Load()
        Load(False)
    End Sub
    ''' <summary>
    ''' With Block False this returns right after commanding motion, and completion is reported
    ''' through LoaderMoveEnd. With Block True it pumps the message loop every 50 ms. When called on
    ''' the UI thread, this lets the Invoke-marshalled callbacks that clear Moving run while the
    ''' method is still waiting.
    ''' </summary>
    Public Sub Load(ByVal Block As Boolean)
        ' Both limit port definitions are reset to No before moving; the LimitTripped handler sets
        ' the tripped side to Yes only while it backs off the sensor.
        mSingleAxisAnimatics.Motor1.PositiveLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        mSingleAxisAnimatics.Motor1.NegativeLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        Select Case mLoadLimit
            Case MotionSystems.IMotionSystem.LimitValue.In3
                ' Load only travels from the unload sensor. At the load-end sensor nothing
                ' happens. Between sensors it first hunts to the unload sensor. Without Block,
                ' LoadAfterLimitHunt makes the trip handler call Load again once that sensor is
                ' found; with Block, the hunt is awaited here before the travel.
                If mSingleAxisAnimatics.FarLimitTripped Then Exit Sub
                If Not mSingleAxisAnimatics.NearLimitTripped Then
                    ' Both buttons stay disabled through the hunt and the travel that follows, so
                    ' a second request cannot start meanwhile.
                    Me.LoadAfterLimitHunt = Not Block : btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
                    Me.FindUnloadLimit()
                    If Not Block Then Exit Sub
                    WaitForLimitHunt()
                    ' After a blocking hunt, a timeout leaves the sensor untripped, so the load is
                    ' abandoned here.
                    If Not mSingleAxisAnimatics.NearLimitTripped Then Exit Sub
                End If
            ' Mirror case for a load sensor on In2: the unload sensor is then the far limit, and
            ' the hunt and travel directions swap.
            Case MotionSystems.IMotionSystem.LimitValue.In2
                If mSingleAxisAnimatics.NearLimitTripped Then Exit Sub
                If Not mSingleAxisAnimatics.FarLimitTripped Then
                    Me.LoadAfterLimitHunt = Not Block : btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
                    Me.FindUnloadLimit()
                    If Not Block Then Exit Sub
                    WaitForLimitHunt()
                    If Not mSingleAxisAnimatics.FarLimitTripped Then Exit Sub
                End If
        End Select
        ' The start encoder reading is taken before the move, so the LimitTripped handler measures
        ' the whole move, creep and back-off included.
        MoveStartEncoderValue = mSingleAxisAnimatics.Motor1.AbsolutePosition
        btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
        ' Motion monitoring is on for the travel move; the Moved handler turns it off and turns
        ' limit monitoring on.
        mSingleAxisAnimatics.MonitorMotion = True
        Dim TravelAcceleration As Utility.Single_w_length = mTravelAcceleration
        ' Box values are read through Convert.ToInt32, so they are rounded to whole units. Without
        ' configuration the defaults are used as they are: 400 mm at 300 mm/s with 200 mm/s2.
        If Not nudTravelAcceleration Is Nothing Then TravelAcceleration = New Utility.Single_w_length(Convert.ToInt32(nudTravelAcceleration.Value), Utility.units.length.millimeter)
        Dim TravelSpeed As Utility.Single_w_length = mTravelSpeed
        If Not nudTravelSpeed Is Nothing Then TravelSpeed = New Utility.Single_w_length(Convert.ToInt32(nudTravelSpeed.Value), Utility.units.length.millimeter)
        Dim TravelDistance As Utility.Single_w_length = mTravelDistance
        If Not nudTravelDistance Is Nothing Then TravelDistance = New Utility.Single_w_length(Convert.ToInt32(nudTravelDistance.Value), Utility.units.length.millimeter)
        ' AnimaticsSmartMotor.MotorAcceleration converts the linear acceleration into the motor's
        ' setting using the motor class and the leadscrew.
        mSingleAxisAnimatics.Motor1.AccelerationDeceleration = AnimaticsSmartMotor.MotorAcceleration(TravelAcceleration, mSingleAxisAnimatics.Motor1.MotorClass, mLeadscrew)
        Select Case mLoadLimit
            Case MotionSystems.IMotionSystem.LimitValue.In3
                ' Travels away from the unload sensor by the full travel distance; the Moved
                ' handler then creeps the rest of the way to the load sensor.
                mSingleAxisAnimatics.MoveFarther(TravelDistance, TravelSpeed)
            Case MotionSystems.IMotionSystem.LimitValue.In2
                mSingleAxisAnimatics.MoveNearer(TravelDistance, TravelSpeed)
        End Select
        Me.Moving = True
        RaiseEvent LoaderMoveStart(Me, LoaderPositionValue.Load)
        If Not Block Then Exit Sub
        ' Moving is cleared only in the LimitTripped handler's Finally. A blocking call therefore
        ' returns once the destination sensor has tripped and the back-off is done, or once that
        ' handler has failed.
        While Moving
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        End While
    End Sub
#End Region

#Region " Method:Unload "
    Public Sub Unload()
        Unload(False)
    End Sub
    ''' <summary>
    ''' Same sequence as Load in the opposite direction, with one difference. When the loader is
    ''' between sensors, the hunt itself ends at the unload sensor, so the method returns after it
    ''' without a travel move. LoadAfterLimitHunt is cleared so the trip handler does not start a
    ''' load.
    ''' </summary>
    Public Sub Unload(ByVal Block As Boolean)
        mSingleAxisAnimatics.Motor1.PositiveLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        mSingleAxisAnimatics.Motor1.NegativeLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        Select Case mLoadLimit
            Case MotionSystems.IMotionSystem.LimitValue.In3
                ' Already at the unload sensor, so there is nothing to do.
                If mSingleAxisAnimatics.NearLimitTripped Then Exit Sub
                If Not mSingleAxisAnimatics.FarLimitTripped Then
                    Me.LoadAfterLimitHunt = False : btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
                    Me.FindUnloadLimit()
                    If Block Then WaitForLimitHunt()
                    Exit Sub
                End If
            Case MotionSystems.IMotionSystem.LimitValue.In2
                If mSingleAxisAnimatics.FarLimitTripped Then Exit Sub
                If Not mSingleAxisAnimatics.NearLimitTripped Then
                    Me.LoadAfterLimitHunt = False : btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
                    Me.FindUnloadLimit()
                    If Block Then WaitForLimitHunt()
                    Exit Sub
                End If
        End Select
        MoveStartEncoderValue = mSingleAxisAnimatics.Motor1.AbsolutePosition
        btnLoadUnload.Enabled = False : btnReleaseBrake.Enabled = False
        mSingleAxisAnimatics.MonitorMotion = True
        Dim TravelAcceleration As Utility.Single_w_length = mTravelAcceleration
        If Not nudTravelAcceleration Is Nothing Then TravelAcceleration = New Utility.Single_w_length(Convert.ToInt32(nudTravelAcceleration.Value), Utility.units.length.millimeter)
        Dim TravelSpeed As Utility.Single_w_length = mTravelSpeed
        If Not nudTravelSpeed Is Nothing Then TravelSpeed = New Utility.Single_w_length(Convert.ToInt32(nudTravelSpeed.Value), Utility.units.length.millimeter)
        Dim TravelDistance As Utility.Single_w_length = mTravelDistance
        If Not nudTravelDistance Is Nothing Then TravelDistance = New Utility.Single_w_length(Convert.ToInt32(nudTravelDistance.Value), Utility.units.length.millimeter)
        mSingleAxisAnimatics.Motor1.AccelerationDeceleration = AnimaticsSmartMotor.MotorAcceleration(TravelAcceleration, mSingleAxisAnimatics.Motor1.MotorClass, mLeadscrew)
        Select Case mLoadLimit
            Case MotionSystems.IMotionSystem.LimitValue.In3
                ' Travels toward the unload sensor; the Moved handler sees a caption other than
                ' "load" and creeps the rest of the way to the near limit.
                mSingleAxisAnimatics.MoveNearer(TravelDistance, TravelSpeed)
            Case MotionSystems.IMotionSystem.LimitValue.In2
                mSingleAxisAnimatics.MoveFarther(TravelDistance, TravelSpeed)
        End Select
        Me.Moving = True
        RaiseEvent LoaderMoveStart(Me, LoaderPositionValue.Unload)
        If Not Block Then Exit Sub
        While Moving
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        End While
    End Sub
#End Region

#Region " Method:FindUnloadLimit "
    ''' <summary>
    ''' Starts a slow hunt toward the unload sensor (the near limit for In3, the far limit for In2)
    ''' at hunt speed and acceleration, with motion monitoring off and limit monitoring on. The hunt
    ''' ends either in the LimitTripped handler, which stops the timer, or in
    ''' LimitHuntTimer_Elapsed.
    ''' </summary>
    Public Sub FindUnloadLimit()
        mSingleAxisAnimatics.Motor1.PositiveLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        mSingleAxisAnimatics.Motor1.NegativeLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        mSingleAxisAnimatics.MonitorMotion = False : mSingleAxisAnimatics.MonitorLimits = True
        Dim HuntAcceleration As Utility.Single_w_length = mLimitHuntAcceleration
        If Not nudHuntAcceleration Is Nothing Then HuntAcceleration = New Utility.Single_w_length(Convert.ToInt32(nudHuntAcceleration.Value), Utility.units.length.millimeter)
        mSingleAxisAnimatics.Motor1.AccelerationDeceleration = AnimaticsSmartMotor.MotorAcceleration(HuntAcceleration, mSingleAxisAnimatics.Motor1.MotorClass, mLeadscrew)
        Dim HuntSpeed As Utility.Single_w_length = mLimitHuntSpeed
        If Not nudHuntSpeed Is Nothing Then HuntSpeed = New Utility.Single_w_length(Convert.ToInt32(nudHuntSpeed.Value), Utility.units.length.millimeter)
        ' The timer is armed before the move is commanded, so a sensor trip that arrives at once
        ' still finds Enabled True and is handled as the end of the hunt.
        LimitHuntTimer.Enabled = True
        Select Case mLoadLimit
            Case MotionSystems.IMotionSystem.LimitValue.In3
                mSingleAxisAnimatics.MoveToNearLimit(HuntSpeed)
            Case MotionSystems.IMotionSystem.LimitValue.In2
                mSingleAxisAnimatics.MoveToFarLimit(HuntSpeed)
        End Select
        RaiseEvent LoaderSeekingUnloadPosition(Me)
    End Sub
#End Region

#Region " Event:LimitHuntTimer_Elapsed "
    ''' <summary>
    ''' Runs when no sensor was found within 90 s, on a thread-pool thread because no
    ''' SynchronizingObject is set. The motor is stopped here, while the UI update is queued with
    ''' BeginInvoke. MessageBox.Show then blocks this timer thread until it is dismissed. With
    ''' AutoReset False the timer has already turned itself off, which releases WaitForLimitHunt.
    ''' </summary>
    Private Sub LimitHuntTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        mSingleAxisAnimatics.MonitorLimits = False
        mSingleAxisAnimatics.Motor1.DecelerateToStop()
        Control.BeginInvoke(New MethodInvoker(AddressOf EndLimitHunt))
        MessageBox.Show("Unable to find 'UNLOAD' position sensor." & vbLf)
    End Sub

    ''' <summary>
    ''' Reports the hunt as ending at an unknown position and enables the buttons again. The caption
    ''' is left unchanged, so the next click retries the same direction.
    ''' </summary>
    Private Sub EndLimitHunt()
        RaiseEvent LoaderMoveEnd(Me, LoaderPositionValue.Unknown)
        btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True
    End Sub

    ''' <summary>
    ''' Waits with message pumping, 50 ms per pass, until the hunt ends by a sensor trip or a
    ''' timeout; Load then checks the sensor again to tell which.
    ''' </summary>
    Private Sub WaitForLimitHunt()
        While LimitHuntTimer.Enabled
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        End While
    End Sub
#End Region

#Region " Property:LoaderPosition "
    ''' <summary>
    ''' Reads the two sensor inputs directly. Port 2 and port 3 map to Unload and Load when the load
    ''' limit is In3, and the other way round for In2. Neither tripped gives Unknown, and both
    ''' tripped throws.
    ''' </summary>
    Public ReadOnly Property LoaderPosition() As LoaderPositionValue
        Get
            Dim IsUntilimitTripped As Boolean = mSingleAxisAnimatics.Motor1.PortInputState(2)
            Dim IsLoadLimitTripped As Boolean = mSingleAxisAnimatics.Motor1.PortInputState(3)
            If IsUntilimitTripped And IsLoadLimitTripped Then Throw New Exception("An unexpected ModuleLoader hardware error had occurred: both limits tripped.")
            Select Case mLoadLimit
                Case MotionSystems.IMotionSystem.LimitValue.In3
                    If IsUntilimitTripped Then Return LoaderPositionValue.Unload
                    If IsLoadLimitTripped Then Return LoaderPositionValue.Load
                    Return LoaderPositionValue.Unknown
                Case MotionSystems.IMotionSystem.LimitValue.In2
                    If IsUntilimitTripped Then Return LoaderPositionValue.Load
                    If IsLoadLimitTripped Then Return LoaderPositionValue.Unload
                    Return LoaderPositionValue.Unknown
            End Select
        End Get
    End Property
#End Region

#Region " Method:MotorServoEnabled "
    ''' <summary>
    ''' True puts the motor into position mode and starts motion toward the position just read from
    ''' RealTimeAbsolutePosition. False sets the low-torque brake and switches the servo off.
    ''' </summary>
    Private Sub MotorServoEnabled(ByVal State As Boolean)
        If State Then
            mSingleAxisAnimatics.Motor1.ModeTorqueBreak()
            mSingleAxisAnimatics.Motor1.ModePosition()
            mSingleAxisAnimatics.Motor1.AbsolutePosition = mSingleAxisAnimatics.Motor1.RealTimeAbsolutePosition
            mSingleAxisAnimatics.Motor1.StartMotion()
        Else
            mSingleAxisAnimatics.Motor1.Break = AnimaticsSmartMotor.BreakValue.LowTorque
            mSingleAxisAnimatics.Motor1.ServoOff()
        End If
    End Sub
#End Region

#Region " Event:Moved "
    ''' <summary>
    ''' Called by the motion layer when the travel move ends. It swaps from motion monitoring to
    ''' limit monitoring first so the trip during the creep is reported. It then blocks on Invoke
    ''' until the creep has been commanded on the UI thread.
    ''' </summary>
    Private Sub mSingleAxisAnimatics_Moved(ByVal Position As Utility.Single_w_length)
        mSingleAxisAnimatics.MonitorMotion = False : mSingleAxisAnimatics.MonitorLimits = True
        System.Threading.Thread.Sleep(10)
        Control.Invoke(New SingleAxisAnimatics_EventDelegate2(AddressOf mSingleAxisAnimatics_Moved_Handler), New Object() {Position})
    End Sub

    ''' <summary>
    ''' Signature used to pass the Moved callback's position through Control.Invoke.
    ''' </summary>
    Public Delegate Sub SingleAxisAnimatics_EventDelegate2(ByVal Position As Utility.Single_w_length)

    ''' <summary>
    ''' Continues toward the destination sensor at hunt speed and acceleration. The caption still
    ''' shows the requested action, because it flips only when a move completes. "load" with In3
    ''' goes to the far limit and otherwise to the near limit; In2 swaps both. Example with
    ''' defaults: 400 mm at 300 mm/s, then a creep at 10 mm/s until the sensor trips. No hunt timer
    ''' is armed here, so that trip takes the completion path of the LimitTripped handler.
    ''' </summary>
    Private Sub mSingleAxisAnimatics_Moved_Handler(ByVal Position As Utility.Single_w_length)
        mSingleAxisAnimatics.Motor1.PositiveLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        mSingleAxisAnimatics.Motor1.NegativeLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.No
        Dim HuntAcceleration As Utility.Single_w_length = mLimitHuntAcceleration
        If Not nudHuntAcceleration Is Nothing Then HuntAcceleration = New Utility.Single_w_length(Convert.ToInt32(nudHuntAcceleration.Value), Utility.units.length.millimeter)
        mSingleAxisAnimatics.Motor1.AccelerationDeceleration = AnimaticsSmartMotor.MotorAcceleration(HuntAcceleration, mSingleAxisAnimatics.Motor1.MotorClass, mLeadscrew)
        Dim HuntSpeed As Utility.Single_w_length = mLimitHuntSpeed
        If Not nudHuntSpeed Is Nothing Then HuntSpeed = New Utility.Single_w_length(Convert.ToInt32(nudHuntSpeed.Value), Utility.units.length.millimeter)
        If btnLoadUnload.Text.ToLower = "load" Then
            Select Case mLoadLimit
                Case MotionSystems.IMotionSystem.LimitValue.In3
                    mSingleAxisAnimatics.MoveToFarLimit(HuntSpeed)
                Case MotionSystems.IMotionSystem.LimitValue.In2
                    mSingleAxisAnimatics.MoveToNearLimit(HuntSpeed)
            End Select
        Else
            Select Case mLoadLimit
                Case MotionSystems.IMotionSystem.LimitValue.In3
                    mSingleAxisAnimatics.MoveToNearLimit(HuntSpeed)
                Case MotionSystems.IMotionSystem.LimitValue.In2
                    mSingleAxisAnimatics.MoveToFarLimit(HuntSpeed)
            End Select
        End If
    End Sub
#End Region

#Region " Event:LimitTripped "
    ''' <summary>
    ''' Runs the handler synchronously on the UI thread through the panel, so the motor layer's
    ''' calling thread waits for the whole back-off move.
    ''' </summary>
    Private Sub mSingleAxisAnimatics_LimitTripped(ByVal e As MotionSystems.IMotionSystem.LimitValue)
        Control.Invoke(New SingleAxisAnimatics_EventDelegate1(AddressOf mSingleAxisAnimatics_LimitTripped_Handler), New Object() {e})
    End Sub

    Public Delegate Sub SingleAxisAnimatics_EventDelegate1(ByVal e As MotionSystems.IMotionSystem.LimitValue)

    ''' <summary>
    ''' Handles both the end of a hunt and the end of a travel move; limit monitoring is switched
    ''' off first. While the hunt timer is still running, the trip is the end of a hunt: the timer
    ''' is stopped, LoaderMoveEnd is raised and, at the unload sensor, a pending Load is resumed.
    ''' Otherwise the trip ends a travel move, and the code below backs off, measures and reports.
    ''' </summary>
    Private Sub mSingleAxisAnimatics_LimitTripped_Handler(ByVal e As MotionSystems.IMotionSystem.LimitValue)
        Try
            mSingleAxisAnimatics.MonitorLimits = False
            ' For an e other than In3 or In2, these stay at Unknown and Nothing.
            Dim LoaderPosition As LoaderPositionValue
            Dim OtherText As String
            Select Case mLoadLimit
                Case MotionSystems.IMotionSystem.LimitValue.In3
                    Select Case e
                        Case MotionSystems.IMotionSystem.LimitValue.In3
                            LoaderPosition = LoaderPositionValue.Load : OtherText = "Unload"
                            If LimitHuntTimer.Enabled Then
                                LimitHuntTimer.Enabled = False
                                RaiseEvent LoaderMoveEnd(Me, LoaderPosition)
                                btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True : btnLoadUnload.Text = "Unload"
                                MotorServoEnabled(True)
                                Exit Sub
                            End If
                        Case MotionSystems.IMotionSystem.LimitValue.In2
                            LoaderPosition = LoaderPositionValue.Unload : OtherText = "Load"
                            If LimitHuntTimer.Enabled Then
                                LimitHuntTimer.Enabled = False
                                RaiseEvent LoaderMoveEnd(Me, LoaderPosition)
                                btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True
                                ' In a single-line If, both Me.Load() and Exit Sub run only when
                                ' the condition holds. Load is called without Block; this time the
                                ' unload sensor is tripped, so it goes straight to the travel
                                ' move.
                                If LoadAfterLimitHunt Then Me.Load() : Exit Sub
                                btnLoadUnload.Text = OtherText : MotorServoEnabled(True)
                                Exit Sub
                            End If
                    End Select
                Case MotionSystems.IMotionSystem.LimitValue.In2
                    Select Case e
                        Case MotionSystems.IMotionSystem.LimitValue.In3
                            LoaderPosition = LoaderPositionValue.Unload : OtherText = "Load"
                            If LimitHuntTimer.Enabled Then
                                LimitHuntTimer.Enabled = False
                                RaiseEvent LoaderMoveEnd(Me, LoaderPosition)
                                btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True
                                If LoadAfterLimitHunt Then Me.Load() : Exit Sub
                                btnLoadUnload.Text = OtherText : MotorServoEnabled(True)
                                Exit Sub
                            End If
                        Case MotionSystems.IMotionSystem.LimitValue.In2
                            LoaderPosition = LoaderPositionValue.Load : OtherText = "Unload"
                            If LimitHuntTimer.Enabled Then
                                LimitHuntTimer.Enabled = False
                                RaiseEvent LoaderMoveEnd(Me, LoaderPosition)
                                btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True
                                btnLoadUnload.Text = "Unload" : MotorServoEnabled(True)
                                Exit Sub
                            End If
                    End Select
            End Select
            ' Completion path for a travel move: the servo is re-engaged before the tripped side's
            ' limit is defined and the motor flags are reset.
            MotorServoEnabled(True)


            Select Case e
                Case MotionSystems.IMotionSystem.LimitValue.In3
                    mSingleAxisAnimatics.Motor1.PositiveLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.Yes
                Case MotionSystems.IMotionSystem.LimitValue.In2
                    mSingleAxisAnimatics.Motor1.NegativeLimitPort.Definition = AnimaticsSmartMotor.LimitPort.DefinitionValue.Yes
            End Select
            ' Clears the motor's resettable flags and engages the servo again before backing off.
            mSingleAxisAnimatics.Motor1.ResetAllResetableSystemFlagStates() : MotorServoEnabled(True)
            Dim HuntAcceleration As Utility.Single_w_length = mLimitHuntAcceleration
            If Not nudHuntAcceleration Is Nothing Then HuntAcceleration = New Utility.Single_w_length(Convert.ToInt32(nudHuntAcceleration.Value), Utility.units.length.millimeter)
            mSingleAxisAnimatics.Motor1.AccelerationDeceleration = AnimaticsSmartMotor.MotorAcceleration(HuntAcceleration, mSingleAxisAnimatics.Motor1.MotorClass, mLeadscrew)
            Dim HuntSpeed As Utility.Single_w_length = mLimitHuntSpeed
            If Not nudHuntSpeed Is Nothing Then HuntSpeed = New Utility.Single_w_length(Convert.ToInt32(nudHuntSpeed.Value), Utility.units.length.millimeter)
            ' Backs 12 mm away from the sensor just tripped at hunt speed: MoveFarther from In3,
            ' MoveNearer from In2. Asynchronous motion and motion monitoring are switched off for
            ' the back-off and restored in Finally, even if the move throws.
            Dim MoveDistance As New Utility.Single_w_length(12.0F, Utility.units.length.millimeter)
            Dim SaveAsynchronousMotion As Boolean = mSingleAxisAnimatics.AsynchronousMotion : mSingleAxisAnimatics.AsynchronousMotion = False
            Dim SaveMonitorMotion As Boolean = mSingleAxisAnimatics.MonitorMotion : mSingleAxisAnimatics.MonitorMotion = False
            Try
                Select Case e
                    Case MotionSystems.IMotionSystem.LimitValue.In3
                        mSingleAxisAnimatics.MoveFarther(MoveDistance, HuntSpeed)
                    Case MotionSystems.IMotionSystem.LimitValue.In2
                        mSingleAxisAnimatics.MoveNearer(MoveDistance, HuntSpeed)
                End Select
            Finally
                mSingleAxisAnimatics.MonitorMotion = SaveMonitorMotion : mSingleAxisAnimatics.AsynchronousMotion = SaveAsynchronousMotion
            End Try
            ' Repeatability readout. A first move of 120000 counts is only stored. A second of
            ' 120035 gives a delta of 35 and the label shows "Max Enc Del: 35". A third of 119990
            ' gives 45 and raises the maximum to 45. A zero-length move stores 0, so the next move
            ' is treated as a first move again.
            If Not lblMaxDeltaEncoder Is Nothing Then
                Dim LoaderMoveCounts As Integer = Math.Abs(mSingleAxisAnimatics.Motor1.AbsolutePosition - MoveStartEncoderValue)
                If LastMoveEncoderCounts > 0 Then
                    Dim DeltaCounts As Integer = Math.Abs(LoaderMoveCounts - LastMoveEncoderCounts)
                    If DeltaCounts > MaxDeltaCounts Then MaxDeltaCounts = DeltaCounts
                    lblMaxDeltaEncoder.Text = "Max Enc Del: " & CStr(MaxDeltaCounts)
                End If
                LastMoveEncoderCounts = LoaderMoveCounts
            End If
            ' The caption flips to the opposite action only here, at the end of a completed move.
            RaiseEvent LoaderMoveEnd(Me, LoaderPosition)
            btnLoadUnload.Text = OtherText : btnLoadUnload.Enabled = True : btnReleaseBrake.Enabled = True
        Finally
            ' Clearing Moving in Finally releases blocking Load and Unload calls even when the
            ' handler exits early or throws.
            Me.Moving = False
        End Try
    End Sub
#End Region

#Region " Property:TravelDistance "
    ''' <summary>
    ''' The getter reads the box when it exists, rounded to whole millimetres, and otherwise the
    ''' stored default. The setter rejects Nothing and values outside 12 to 500 mm, compared in
    ''' millimetres, and stores a new millimetre value. For example, 600 mm throws "cannot be
    ''' greater than 500 mm".
    ''' </summary>
    Public Property TravelDistance() As Utility.Single_w_length
        Get
            If Not nudTravelDistance Is Nothing Then Return New Utility.Single_w_length(Convert.ToInt32(nudTravelDistance.Value), Utility.units.length.millimeter)
            Return mTravelDistance
        End Get
        Set(ByVal value As Utility.Single_w_length)
            If value Is Nothing Then Throw New Exception("TravelDistance cannot be set to null.")
            If value.val_as(Utility.units.length.millimeter) < TravelDistanceAllowableRange.Min.val_as(Utility.units.length.millimeter) Then Throw New Exception("TravelDistance cannot be less than " & TravelDistanceAllowableRange.Min.val_as(Utility.units.length.millimeter) & " mm.")
            If value.val_as(Utility.units.length.millimeter) > TravelDistanceAllowableRange.Max.val_as(Utility.units.length.millimeter) Then Throw New Exception("TravelDistance cannot be greater than " & TravelDistanceAllowableRange.Max.val_as(Utility.units.length.millimeter) & " mm.")
            mTravelDistance = New Utility.Single_w_length(value.val_as(Utility.units.length.millimeter), Utility.units.length.millimeter)
            If Not nudTravelDistance Is Nothing Then nudTravelDistance.Value = CType(value.val_as(Utility.units.length.millimeter), Decimal)
        End Set
    End Property
#End Region

#Region " Property:Acceleration_MillimetersPerSecond "
    ''' <summary>
    ''' Read and written through the travel acceleration box, so it needs the configuration
    ''' controls; the allowed range is the box's own, 32 to 600.
    ''' </summary>
    Public Property Acceleration_MillimetersPerSecondSquared() As Integer
        Get
            Return Convert.ToInt32(nudTravelAcceleration.Value)
        End Get
        Set(ByVal value As Integer)
            If value < nudTravelAcceleration.Minimum Or value > nudTravelAcceleration.Maximum Then Throw New Exception("Acceleration allowable range is " & nudTravelAcceleration.Minimum & " to " & nudTravelAcceleration.Maximum)
            nudTravelAcceleration.Value = value
        End Set
    End Property
#End Region

#Region " Property:TravelSpeed_MillimetersPerSecond "
    ''' <summary>
    ''' Needs the configuration controls; the allowed range is the speed box's own, 1 to 800.
    ''' </summary>
    Public Property TravelSpeed_MillimetersPerSecond() As Integer
        Get
            Return Convert.ToInt32(nudTravelSpeed.Value)
        End Get
        Set(ByVal value As Integer)
            If value < nudTravelSpeed.Minimum Or value > nudTravelSpeed.Maximum Then Throw New Exception("TravelSpeed allowable range is " & nudTravelSpeed.Minimum & " to " & nudTravelSpeed.Maximum)
            nudTravelSpeed.Value = value
        End Set
    End Property
#End Region

#Region " Property:HuntSpeed_MillimetersPerSecond "
    ''' <summary>
    ''' Needs the configuration controls; the allowed range is the hunt speed box's own, 1 to 800.
    ''' </summary>
    Public Property HuntSpeed_MillimetersPerSecond() As Integer
        Get
            Return Convert.ToInt32(nudHuntSpeed.Value)
        End Get
        Set(ByVal value As Integer)
            If value < nudHuntSpeed.Minimum Or value > nudHuntSpeed.Maximum Then Throw New Exception("HuntSpeed allowable range is " & nudHuntSpeed.Minimum & " to " & nudHuntSpeed.Maximum)
            nudHuntSpeed.Value = value
        End Set
    End Property
#End Region

#Region "Event:NumericUpDown_Enter, ..TextChanged, ..KeyDown, ..Validating "
    ''' <summary>
    ''' Remembers the value on entry and selects the whole text so that typing replaces it. The text
    ''' is converted implicitly into the Integer field.
    ''' </summary>
    Private Sub NumericUpDown_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim nud As NumericUpDown = sender
        Me.WorkingNumericUpDownValue = nud.Text
        nud.Select(0, nud.Text.Length)
    End Sub
    ''' <summary>
    ''' Yellow marks an uncommitted edit: the box is focused and its text differs from the value on
    ''' entry. Changes made while the box is unfocused stay white.
    ''' </summary>
    Private Sub NumericUpDown_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim nud As NumericUpDown = sender
        If nud.Focused And Me.WorkingNumericUpDownValue.ToString <> nud.Text Then nud.BackColor = Color.Yellow Else nud.BackColor = Color.White
    End Sub
    ''' <summary>
    ''' Enter commits at once by running the same validation as leaving the box, with a new
    ''' CancelEventArgs whose Cancel is ignored.
    ''' </summary>
    Private Sub NumericUpDown_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Dim nud As NumericUpDown = sender
            NumericUpDown_Validating(sender, New System.ComponentModel.CancelEventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Commits typed text. Numeric text is rounded to DecimalPlaces with a fixed-point format (with
    ''' 0 places, "37.6" becomes 38). It is left alone if equal to the value on entry, clamped to
    ''' Minimum or Maximum (900 in a 1 to 800 box becomes 800), or else assigned. Except in the
    ''' unchanged case, the final assignment writes Value back into the text, which also discards
    ''' text that fails IsNumeric.
    ''' </summary>
    Private Sub NumericUpDown_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim nud As NumericUpDown = sender
        nud.BackColor = Color.White
        If nud.Text.IsNumeric Then
            Dim NewValue As Decimal = CDec(CDec(nud.Text).ToString("F" & nud.DecimalPlaces))
            If NewValue = Me.WorkingNumericUpDownValue Then
                nud.BackColor = Color.White : Exit Sub
            End If
            If NewValue < nud.Minimum Then
                nud.Value = nud.Minimum
            ElseIf NewValue > nud.Maximum Then
                nud.Value = nud.Maximum
            ElseIf NewValue <> CDec(nud.Text) Or NewValue <> nud.Value Then
                nud.Value = (NewValue)
            End If
        End If
        nud.Text = nud.Value
        nud.BackColor = Color.White
    End Sub
#End Region

#Region " LoaderPositionValue "
    ''' <summary>
    ''' Unknown is the zero value, so it is also what an unassigned LoaderPositionValue holds.
    ''' </summary>
    Public Enum LoaderPositionValue
        Unknown
        Unload
        Load
    End Enum
#End Region

    Public Delegate Sub TtsmMachineControls_ButtonStateChangedDelegate(ByVal sender As Object, ByVal ButtonState As Boolean)

End Class
