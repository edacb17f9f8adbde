Imports VelmeRel
Imports VelmeRel.MotionSystems
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel.PortIO

''' <summary>
''' Panel of the TTSM sample loader: a single-axis SmartMotor stage that carries the sample between
''' its unload sensor (near limit) and its load sensor (far limit), plus the machine's Start and
''' E-Stop buttons, wired to motor inputs and polled while PollButtons is set.
''' </summary>
Public Class TtsmMachineControls
#Region " Private Members "
    Private Const LoaderPort As String = "COM5"
    Private Const StartButtonInput As Integer = 4
    Private Const EStopButtonInput As Integer = 5
    Private mPanel As Panel
    Private mInitialized As Boolean
    Private mLoadUnloadProgressIndicator As Controls.AlwaysEnabledLabel
    Private btnLoadUnload As Button
    Private chkLoadOnAcquire As CheckBox
    Private chkUnloadAfterAcquire As CheckBox
    Private nudSpeed As NumericUpDown
    Private mSpeed As New Utility.Single_w_length(100.0F, Utility.units.length.millimeter)
    Private mSingleAxisAnimatics As SingleAxisAnimatics
    Private mDestination As SampleLoaderPositionValue
    Private mMoving As Boolean
    Private WithEvents ButtonPollTimer As System.Timers.Timer
    Private LastEStopState As Boolean
    Private LastStartButtonState As Boolean
#End Region

#Region " Events "
    Public Event StartButtonStateChanged(ByVal sender As Object, ByVal ButtonState As Boolean)
    Public Event EStopButtonStateChanged(ByVal sender As Object, ByVal ButtonState As Boolean)
    Public Event SampleLoaderMoveStart(ByVal sender As Object, ByVal Destination As SampleLoaderPositionValue)
    Public Event SampleLoaderMoveEnd(ByVal sender As Object, ByVal Destination As SampleLoaderPositionValue)
    Public Event SampleLoaderSeekingUnloadPosition(ByVal sender As Object)

    Public Delegate Sub TtsmMachineControls_ButtonStateChangedDelegate(ByVal sender As Object, ByVal ButtonState As Boolean)
#End Region

#Region " Initialization "
    ''' <summary>
    ''' With IncludeConfiguration the panel also shows the loader speed.
    ''' </summary>
    Public Sub New(ByVal IncludeConfiguration As Boolean)
        mLoadUnloadProgressIndicator = New Controls.AlwaysEnabledLabel
        mLoadUnloadProgressIndicator.Font = New Font(mLoadUnloadProgressIndicator.Font.FontFamily, 36.0F)
        mLoadUnloadProgressIndicator.AutoSize = True
        mLoadUnloadProgressIndicator.Padding = New Padding(0, 0, 0, 8)
        mLoadUnloadProgressIndicator.Visible = False
        mPanel = New Panel With {.Width = 190, .BackColor = Color.LightGray}
        btnLoadUnload = New Button With {.Size = New Size(93, 36), .Text = "Load"}
        btnLoadUnload.Location = New Point(CInt(mPanel.Width / 2 - btnLoadUnload.Width / 2), 12)
        AddHandler btnLoadUnload.Click, AddressOf btnLoadUnload_Click
        chkLoadOnAcquire = New CheckBox With {.Text = "Load on Acquire", .AutoSize = True, .Location = New Point(20, btnLoadUnload.Bottom + 10)}
        chkUnloadAfterAcquire = New CheckBox With {.Text = "Unload after Acquire", .AutoSize = True, .Location = New Point(20, chkLoadOnAcquire.Top + 24)}
        mPanel.Controls.AddRange(New System.Windows.Forms.Control() {btnLoadUnload, chkLoadOnAcquire, chkUnloadAfterAcquire})
        mPanel.Height = chkUnloadAfterAcquire.Top + 40
        If IncludeConfiguration Then
            Dim lblSpeed As New Label With {.Text = "Speed (mm/s)", .AutoSize = True, .Location = New Point(20, chkUnloadAfterAcquire.Top + 30)}
            nudSpeed = New NumericUpDown With {.Minimum = 1, .Maximum = 300, .Value = CDec(mSpeed.val), .Width = 50, .Location = New Point(120, lblSpeed.Top - 2)}
            mPanel.Controls.AddRange(New System.Windows.Forms.Control() {lblSpeed, nudSpeed})
            mPanel.Height = nudSpeed.Bottom + 16
        End If
        ButtonPollTimer = New System.Timers.Timer With {.Interval = 100}
    End Sub

    ''' <summary>
    ''' The loader is found on first use, once the station's devices are connected: the panel is
    ''' initialized when a SmartMotor answers on the loader port.
    ''' </summary>
    Public ReadOnly Property Initialized() As Boolean
        Get
            If Not mInitialized AndAlso SerialIO.ComPortExists(LoaderPort) Then
                Try
                    Dim Screw As New Leadscrew(Leadscrew.ExtensionValue.P40X12, New Utility.Single_w_length(12.0F, Utility.units.length.millimeter), New Utility.Single_w_length(500.0F, Utility.units.length.millimeter))
                    mSingleAxisAnimatics = New SingleAxisAnimatics(LoaderPort, AnimaticsSmartMotor.BaudRateValue.BR9600, 1, AnimaticsSmartMotor.LimitInputValue.In3, Screw)
                    AddHandler mSingleAxisAnimatics.LimitTripped, AddressOf mSingleAxisAnimatics_LimitTripped
                    AddHandler mSingleAxisAnimatics.MotionAborted, AddressOf mSingleAxisAnimatics_MotionAborted
                    mSingleAxisAnimatics.MonitorLimits = True
                    mInitialized = True
                    ResetControls()
                Catch ex As Exception
                    Algorithms.LogFile.info("SurfaceMeasurement", "TTSM sample loader not available on " & LoaderPort & ": " & ex.Message)
                End Try
            End If
            Return mInitialized
        End Get
    End Property
#End Region

#Region " Properties "
    Public ReadOnly Property Control() As Panel
        Get
            Return mPanel
        End Get
    End Property

    Public ReadOnly Property LoadUnloadProgressIndicator() As Controls.AlwaysEnabledLabel
        Get
            Return mLoadUnloadProgressIndicator
        End Get
    End Property

    Public Property LoadOnAcquire() As Boolean
        Get
            Return chkLoadOnAcquire.Checked
        End Get
        Set(ByVal value As Boolean)
            chkLoadOnAcquire.Checked = value
        End Set
    End Property

    Public Property UnloadAfterAcquire() As Boolean
        Get
            Return chkUnloadAfterAcquire.Checked
        End Get
        Set(ByVal value As Boolean)
            chkUnloadAfterAcquire.Checked = value
        End Set
    End Property

    Public ReadOnly Property EStopButtonEngaged() As Boolean
        Get
            Return Initialized AndAlso mSingleAxisAnimatics.Motor1.PortInputState(EStopButtonInput)
        End Get
    End Property

    ''' <summary>
    ''' Load and Unload are the sensors the loader stands on; between them it is Unknown.
    ''' </summary>
    Public ReadOnly Property SampleLoaderPosition() As SampleLoaderPositionValue
        Get
            If Not Initialized Then Return SampleLoaderPositionValue.Unknown
            If mSingleAxisAnimatics.FarLimitTripped Then Return SampleLoaderPositionValue.Load
            If mSingleAxisAnimatics.NearLimitTripped Then Return SampleLoaderPositionValue.Unload
            Return SampleLoaderPositionValue.Unknown
        End Get
    End Property

    ''' <summary>
    ''' While True the Start and E-Stop buttons are read every 100 ms and their changes raised, each
    ''' on a pool thread of its own: the handlers Invoke the UI, which may stay in a dialog meanwhile.
    ''' </summary>
    Public Property PollButtons() As Boolean
        Get
            Return ButtonPollTimer.Enabled
        End Get
        Set(ByVal value As Boolean)
            ButtonPollTimer.Enabled = value AndAlso Initialized
        End Set
    End Property

    Private ReadOnly Property Speed() As Utility.Single_w_length
        Get
            If nudSpeed IsNot Nothing Then Return New Utility.Single_w_length(CSng(nudSpeed.Value), Utility.units.length.millimeter)
            Return mSpeed
        End Get
    End Property
#End Region

#Region " Methods "
    Public Sub Load()
        If Not Initialized OrElse mMoving OrElse EStopButtonEngaged Then Exit Sub
        If SampleLoaderPosition = SampleLoaderPositionValue.Load Then Exit Sub
        StartMove(SampleLoaderPositionValue.Load)
        RaiseEvent SampleLoaderMoveStart(Me, SampleLoaderPositionValue.Load)
        mSingleAxisAnimatics.MoveToFarLimit(Speed)
    End Sub

    ''' <summary>
    ''' From an unknown position the loader seeks the unload sensor, which is reported as such. At
    ''' the unload sensor the unload ends at once (after an acquisition the main window waits for it).
    ''' </summary>
    Public Sub Unload()
        If Not Initialized OrElse mMoving OrElse EStopButtonEngaged Then Exit Sub
        Dim Position As SampleLoaderPositionValue = SampleLoaderPosition
        If Position = SampleLoaderPositionValue.Unload Then RaiseEvent SampleLoaderMoveEnd(Me, Position) : Exit Sub
        StartMove(SampleLoaderPositionValue.Unload)
        If Position = SampleLoaderPositionValue.Unknown Then
            RaiseEvent SampleLoaderSeekingUnloadPosition(Me)
        Else
            RaiseEvent SampleLoaderMoveStart(Me, SampleLoaderPositionValue.Unload)
        End If
        mSingleAxisAnimatics.MoveToNearLimit(Speed)
    End Sub

    Private Sub StartMove(ByVal Destination As SampleLoaderPositionValue)
        mDestination = Destination
        mMoving = True
        btnLoadUnload.Enabled = False
        mSingleAxisAnimatics.MonitorLimits = True
    End Sub

    ''' <summary>
    ''' Puts the button back to the command that fits the loader's position.
    ''' </summary>
    Public Sub ResetControls()
        mMoving = False
        btnLoadUnload.Enabled = True
        btnLoadUnload.Text = If(SampleLoaderPosition = SampleLoaderPositionValue.Load, "Unload", "Load")
    End Sub

    Private Sub btnLoadUnload_Click(ByVal sender As Object, ByVal e As EventArgs)
        If btnLoadUnload.Text = "Load" Then Me.Load() Else Me.Unload()
    End Sub

    ''' <summary>
    ''' Motion events come from the stage's thread; the end of a move is reported on the panel's.
    ''' </summary>
    Private Sub EndMove(ByVal Position As SampleLoaderPositionValue)
        If mPanel.InvokeRequired Then
            mPanel.Invoke(New Action(Of SampleLoaderPositionValue)(AddressOf EndMove), Position)
            Exit Sub
        End If
        If Not mMoving Then Exit Sub
        ResetControls()
        RaiseEvent SampleLoaderMoveEnd(Me, Position)
    End Sub

    Private Sub mSingleAxisAnimatics_LimitTripped(ByVal Limit As IMotionSystem.LimitValue)
        Dim Position As SampleLoaderPositionValue = If(Limit = IMotionSystem.LimitValue.In3, SampleLoaderPositionValue.Load, SampleLoaderPositionValue.Unload)
        If Position = mDestination Then EndMove(Position)
    End Sub

    Private Sub mSingleAxisAnimatics_MotionAborted()
        EndMove(SampleLoaderPositionValue.Unknown)
    End Sub

    ''' <summary>
    ''' An engaged E-Stop stops the loader, which then ends its move at Unknown.
    ''' </summary>
    Private Sub ButtonPollTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ButtonPollTimer.Elapsed
        Dim EStop As Boolean = EStopButtonEngaged
        If EStop <> LastEStopState Then
            LastEStopState = EStop
            If EStop AndAlso mMoving Then mSingleAxisAnimatics.AbortMotion()
            Utility.Misc.AsynchronousEventRaiser(EStopButtonStateChangedEvent, New Object() {Me, EStop})
        End If
        Dim Start As Boolean = mSingleAxisAnimatics.Motor1.PortInputState(StartButtonInput)
        If Start <> LastStartButtonState Then
            LastStartButtonState = Start
            Utility.Misc.AsynchronousEventRaiser(StartButtonStateChangedEvent, New Object() {Me, Start})
        End If
    End Sub
#End Region

#Region " SampleLoaderPositionValue "
    Public Enum SampleLoaderPositionValue
        Unknown
        Unload
        Load
    End Enum
#End Region

End Class
