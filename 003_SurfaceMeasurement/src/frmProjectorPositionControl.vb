' Shows a small tool window that drives one serial-connected rotation stage as a "shift" around
' the middle of its travel. The constructor finds the device by serial number, loads its embedded
' JSON configuration, homes it, lays out the controls and starts a background poll. The on-screen
' shift is always worked out as mAngleOffset minus the device angle, and moves are sent as that
' offset minus the requested shift. The poll reports power loss and recovery to the UI thread,
' which locks the controls until the Home button succeeds again.
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports VelmeRel.MotionSystems
Imports VelmeRel.Utility

Public Class frmProjectorPositionControl
    Inherits frmFixedToolWindow

    ''' <summary>
    ''' Holds the device's minimum and maximum angle in degrees. AbsoluteAngle checks its input
    ''' against these, and the constructor derives mAngleOffset from the maximum.
    ''' </summary>
    Private mAbsoluteAngleLimits As VelmeRel.Utility.MinMax_t

    ''' <summary>
    ''' Left buttons pass positive steps to RotateAxisRelative and right buttons pass negative ones.
    ''' After each move the box shows mAngleOffset minus the angle, so an angle that rises by 0.5
    ''' makes the displayed shift fall by 0.5.
    ''' </summary>
    Private btnShiftLeftCoarse As NoFocusButton
    Private btnShiftLeftFine As NoFocusButton
    Private btnShiftLeftSuperFine As NoFocusButton

    Private btnShiftRightCoarse As NoFocusButton
    Private btnShiftRightFine As NoFocusButton
    Private btnShiftRightSuperFine As NoFocusButton

    Private mToolTip As ToolTip

    Private txtShift As VelmeRel.Controls.NumericTextbox
    Private btnHome As Button

    Private lblShift As Label

    Private mMimeliaRS As MimeliaRS

    ''' <summary>
    ''' This is half of the maximum angle, and it is the angle that counts as zero shift. For
    ''' example, a maximum of 10 gives an offset of 5, a shift range of -5 to 5, and a shift of 2
    ''' that means angle 3.
    ''' </summary>
    Private mAngleOffset As Single

    Private mPollingThread As Threading.Thread
    ''' <summary>
    ''' The last power state reported by the poll. IsHomedReponds acts only when a new state differs
    ''' from this one.
    ''' </summary>
    Private mLastPowerState As Boolean

    Public Delegate Sub ProjectorPositionControl_EventDelegate1(PowerPresent As Boolean)

    Public Sub New(MimeliaRsSerialNumber As Long)
        Text = "Projector Position Control"

        ' Finds the device whose serial number matches. If there is no match the constructor
        ' throws before any control or thread is created.
        Dim MimeliaRsInfo = MimeliaRS.ConnectedDevices().
            Where(Function(x) x.SerialNumber = MimeliaRsSerialNumber).
            FirstOrDefault

        If MimeliaRsInfo Is Nothing Then
            Throw New Exception("Mimelia RS device with Serial Number " & MimeliaRsSerialNumber & " was not found.")
        End If

        mMimeliaRS = New MimeliaRS(MimeliaRsInfo.ComPort, MimeliaRsInfo.SerialNumber)
        mMimeliaRS.Init()

        'initiallize unit configuration
        Dim AssemblyFromType As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(MimeliaRS))

        Dim fs As System.IO.Stream = AssemblyFromType.GetManifestResourceStream("VelmeRel.MotionSystems.Mimelia_X-RST120AK-03_Configuration.json")
        Dim tr As New System.IO.StreamReader(fs)
        Dim ConfigJson As String = tr.ReadToEnd()

        ' Assigns the embedded configuration text to the device before Home is called.
        mMimeliaRS.DeviceState = ConfigJson

        mMimeliaRS.Home()

        ' Starts as True because the device has just been homed, so the first successful poll
        ' changes nothing on screen.
        mLastPowerState = True

        mToolTip = New ToolTip()

        'Slow
        btnShiftLeftCoarse = New NoFocusButton()
        AddHandler btnShiftLeftCoarse.Click, AddressOf btnShiftLeftCoarse_Click
        btnShiftLeftCoarse.Location = New Drawing.Point(10, 10)
        btnShiftLeftCoarse.Size = New Drawing.Size(34, 26)
        btnShiftLeftCoarse.Text = "<<<"
        Me.Controls.Add(btnShiftLeftCoarse)
        ' Field initializers run before this constructor body, so CoarseShift, FineShift and
        ' SuperFineShift already hold their values when the tooltips are built.
        mToolTip.SetToolTip(btnShiftLeftCoarse, "Shift Left " & CoarseShift)

        'Medium
        btnShiftLeftFine = New NoFocusButton()
        AddHandler btnShiftLeftFine.Click, AddressOf btnShiftLeftFine_Click
        btnShiftLeftFine.Size = btnShiftLeftCoarse.Size
        btnShiftLeftFine.Text = "<<"
        btnShiftLeftFine.Location = New System.Drawing.Point(btnShiftLeftCoarse.Right, btnShiftLeftCoarse.Top)
        Me.Controls.Add(btnShiftLeftFine)
        mToolTip.SetToolTip(btnShiftLeftFine, "Shift Left " & FineShift)

        'Fast
        btnShiftLeftSuperFine = New NoFocusButton()
        AddHandler btnShiftLeftSuperFine.Click, AddressOf btnShiftLeftSuperFine_Click
        btnShiftLeftSuperFine.Size = btnShiftLeftFine.Size
        btnShiftLeftSuperFine.Text = "<"
        btnShiftLeftSuperFine.Location = New System.Drawing.Point(btnShiftLeftFine.Right, btnShiftLeftFine.Top)
        Me.Controls.Add(btnShiftLeftSuperFine)
        mToolTip.SetToolTip(btnShiftLeftSuperFine, "Shift Left " & SuperFineShift)

        txtShift = New VelmeRel.Controls.NumericTextbox
        AddHandler txtShift.KeyDown, AddressOf nudShift_KeyDown

        txtShift.DecimalPlaces = 2
        txtShift.Width = 46
        txtShift.Location = New System.Drawing.Point(btnShiftLeftSuperFine.Right + 16, btnShiftLeftSuperFine.Top + 4)

        Me.Controls.Add(txtShift)

        ' The N/A label and the Home button are placed exactly over the shift box. Only one of the
        ' three is meant to be visible at a time, depending on the power and homing state.
        lblShift = New Label()
        lblShift.Size = txtShift.Size
        lblShift.Text = "N/A"
        lblShift.TextAlign = Drawing.ContentAlignment.MiddleCenter
        lblShift.Visible = False
        lblShift.Location = txtShift.Location
        Me.Controls.Add(lblShift)

        btnHome = New Button()
        AddHandler btnHome.Click, AddressOf btnHome_Click
        btnHome.Text = "Home"
        btnHome.Size = txtShift.Size
        btnHome.Location = txtShift.Location
        btnHome.Visible = False
        Me.Controls.Add(btnHome)

        'Fast
        btnShiftRightSuperFine = New NoFocusButton()
        AddHandler btnShiftRightSuperFine.Click, AddressOf btnShiftRightSuperFine_Click
        btnShiftRightSuperFine.Size = btnShiftLeftSuperFine.Size
        btnShiftRightSuperFine.Text = ">"
        btnShiftRightSuperFine.Location = New System.Drawing.Point(txtShift.Right + 16, btnShiftLeftSuperFine.Top)
        Me.Controls.Add(btnShiftRightSuperFine)
        mToolTip.SetToolTip(btnShiftRightSuperFine, "Shift Right " & SuperFineShift)

        'Medium
        btnShiftRightFine = New NoFocusButton()
        AddHandler btnShiftRightFine.Click, AddressOf btnShiftRightFine_Click
        btnShiftRightFine.Size = btnShiftRightSuperFine.Size
        btnShiftRightFine.Text = ">>"
        btnShiftRightFine.Location = New System.Drawing.Point(btnShiftRightSuperFine.Right, btnShiftRightSuperFine.Top)
        Me.Controls.Add(btnShiftRightFine)
        mToolTip.SetToolTip(btnShiftRightFine, "Shift Right " & FineShift)

        'Slow
        btnShiftRightCoarse = New NoFocusButton()
        AddHandler btnShiftRightCoarse.Click, AddressOf btnShiftRightCoarse_Click
        btnShiftRightCoarse.Size = btnShiftRightFine.Size
        btnShiftRightCoarse.Text = ">>>"
        btnShiftRightCoarse.Location = New System.Drawing.Point(btnShiftRightFine.Right, btnShiftRightFine.Top)
        Me.Controls.Add(btnShiftRightCoarse)
        mToolTip.SetToolTip(btnShiftRightCoarse, "Shift Right " & CoarseShift)

        mAbsoluteAngleLimits = New VelmeRel.Utility.MinMax_t(mMimeliaRS.MinimumAngle, mMimeliaRS.MaximumAngle, units.angle.degree)
        ' Adds the first button's left and top offsets to the far edges, giving the same 10-pixel
        ' margin on every side.
        Me.ClientSize = New Drawing.Size(btnShiftRightCoarse.Right + btnShiftLeftCoarse.Left, btnShiftLeftCoarse.Bottom + btnShiftLeftCoarse.Top)

        mAngleOffset = mAbsoluteAngleLimits.Max.val / 2
        txtShift.Minimum = -mAngleOffset
        txtShift.Maximum = mAngleOffset
        mToolTip.SetToolTip(txtShift, "Range: " & txtShift.Minimum.ToString("F" & txtShift.DecimalPlaces) & " to " & txtShift.Maximum.ToString("F" & txtShift.DecimalPlaces))

        ' The thread is marked as background so it cannot keep the process alive. DoWork stops on
        ' its own once the form is disposed.
        mPollingThread = New Threading.Thread(AddressOf DoWork)
        mPollingThread.IsBackground = True
        mPollingThread.Start()
    End Sub

    ''' <summary>
    ''' Every 500 ms it reads IsHomed. If the read succeeds it reports True, and if it throws it
    ''' reports False. The report goes through Invoke so that IsHomedReponds runs on the UI thread.
    ''' The loop skips its turn until the window handle exists, and it leaves once the form is
    ''' disposed, including when Invoke fails during disposal.
    ''' </summary>
    Private Sub DoWork()
        While True
            Threading.Thread.Sleep(500)
            If IsDisposed Then Exit While
            If Not IsHandleCreated Then Continue While
            Dim args(0) As Object
            Try
                args(0) = True
                Dim IsHomed As Boolean = mMimeliaRS.IsHomed
                Me.Invoke(New ProjectorPositionControl_EventDelegate1(AddressOf IsHomedReponds), args)
            Catch ex As Exception
                args(0) = False
                Try
                    Me.Invoke(New ProjectorPositionControl_EventDelegate1(AddressOf IsHomedReponds), args)
                Catch
                    If IsDisposed Then Exit While
                End Try
            End Try
        End While
    End Sub

    ''' <summary>
    ''' When power returns, the shift controls stay disabled and the knob is switched off. Only the
    ''' Home button is offered, and btnHome_Click re-enables the rest. When power is lost, the
    ''' controls are disabled and the shift box is replaced by the N/A label.
    ''' </summary>
    Private Sub IsHomedReponds(state As Boolean)
        If state <> mLastPowerState Then
            If state Then 'Back on line
                Text = "Projector Position Control (Requires Homing)"
                mMimeliaRS.KnobEnabled = False
                lblShift.Visible = False
                btnHome.Enabled = True
                btnHome.Visible = True
            Else 'Lost power
                Text = "Projector Position Control (POWER LOSS)"
                ControlEnabledState(False)
                txtShift.Visible = False
                lblShift.Visible = True
            End If
            mLastPowerState = state
        End If

    End Sub

    Public Property Shift As Single
        Set(value As Single)
            ' Rounds the value to 2 decimal places before the range check. For example, with an
            ' offset of 5, a value of 1.234 becomes 1.23 and is sent as angle 3.77.
            Dim Req_Shift As Single = Math.Round(value, 2)
            If Req_Shift > mAngleOffset Then Throw New Exception("Shift cannot be greater than " & mAngleOffset)
            If Req_Shift < -mAngleOffset Then Throw New Exception("Shift cannot be less than " & -mAngleOffset)

            ControlEnabledState(False)
            Try
                mMimeliaRS.RotateAxisAbsolute(mAngleOffset - Req_Shift)
                ' The box shows the requested shift, not a read-back angle, once the move
                ' succeeds.
                txtShift.Value = Req_Shift
            Catch ex As Exception
                ' Unlike AbsoluteAngle, a failed move is passed on to the caller and the box keeps
                ' its previous value. The Finally block still unlocks the controls.
                Throw
            Finally
                ControlEnabledState(True)
            End Try

        End Set
        Get
            ' Returns the box value, which is the last value set or read back, not a fresh reading
            ' from the device.
            Return txtShift.Value
        End Get
    End Property

    Public Property AbsoluteAngle As Single
        Set(value As Single)
            ' The limits are checked before rounding to 2 places.
            If value < mAbsoluteAngleLimits.Min.val Then Throw New Exception("AbsoluteAngle cannot be less than " & mAbsoluteAngleLimits.Min.val)
            If value > mAbsoluteAngleLimits.Max.val Then Throw New Exception("AbsoluteAngle cannot be greater than " & mAbsoluteAngleLimits.Max.val)

            Dim Req_AbsoluteAngle As Single = Math.Round(value, 2)

            ControlEnabledState(False)
            Try
                mMimeliaRS.RotateAxisAbsolute(Req_AbsoluteAngle)
                txtShift.Value = mAngleOffset - Req_AbsoluteAngle
            Catch ex As Exception
                ' A failed move is not reported to the caller. Instead the box is resynchronised
                ' from whatever angle the device now reports.
                RefreshShiftFromAngle()
            Finally
                ControlEnabledState(True)
            End Try

        End Set
        Get
            Return mMimeliaRS.Angle
        End Get
    End Property

    ''' <summary>
    ''' Because the Selectable style is off, clicking one of these buttons does not take focus.
    ''' nudShift_KeyDown acts only while the shift box has focus.
    ''' </summary>
    Public Class NoFocusButton
        Inherits Button

        Sub New()
            MyBase.New()
            MyBase.SetStyle(ControlStyles.Selectable, False)
        End Sub

    End Class

    Dim CoarseShift As Single = 0.5
    Dim FineShift As Single = 0.1
    Dim SuperFineShift As Single = 0.01
    Private Sub btnShiftLeftCoarse_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            ' Any move error is swallowed. The Finally block then shows the angle read back from
            ' the device, so the box reflects where the stage actually stopped.
            mMimeliaRS.RotateAxisRelative(CoarseShift)
        Catch ex As Exception
        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try

    End Sub
    Private Sub btnShiftLeftFine_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            mMimeliaRS.RotateAxisRelative(FineShift)
        Catch ex As Exception
        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try
    End Sub
    Private Sub btnShiftLeftSuperFine_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            mMimeliaRS.RotateAxisRelative(SuperFineShift)
        Catch ex As Exception

        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try

    End Sub

    Private Sub btnShiftRightCoarse_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            mMimeliaRS.RotateAxisRelative(-CoarseShift)
        Catch ex As Exception

        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try
    End Sub
    Private Sub btnShiftRightFine_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            mMimeliaRS.RotateAxisRelative(-FineShift)
        Catch ex As Exception

        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try
    End Sub
    Private Sub btnShiftRightSuperFine_Click(sender As Object, e As EventArgs)
        ControlEnabledState(False)
        Try
            mMimeliaRS.RotateAxisRelative(-SuperFineShift)
        Catch ex As Exception

        Finally
            ControlEnabledState(True)
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        End Try
    End Sub

    Private Sub nudShift_KeyDown(sender As Object, e As KeyEventArgs)
        If txtShift.Focused Then
            If e.KeyCode = Keys.Enter Then
                ' Lets pending UI messages run before the controls are locked during the move.
                Application.DoEvents()
                ControlEnabledState(False)
                Try
                    ' The text is converted to a number implicitly inside the Try, so text that
                    ' cannot be converted lands in the Catch just like a device error. On success
                    ' the box keeps the typed text rather than a read-back value.
                    mMimeliaRS.RotateAxisAbsolute(mAngleOffset - txtShift.Text)
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    RefreshShiftFromAngle()
                Finally
                    ControlEnabledState(True)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Locks or unlocks the six step buttons and the shift box together, with layout suspended. The
    ''' Home button is left alone because IsHomedReponds and btnHome_Click manage it separately.
    ''' </summary>
    Private Sub ControlEnabledState(state As Boolean)
        Me.SuspendLayout()
        btnShiftLeftCoarse.Enabled = state
        btnShiftLeftFine.Enabled = state
        btnShiftLeftSuperFine.Enabled = state
        txtShift.Enabled = state

        btnShiftRightCoarse.Enabled = state
        btnShiftRightFine.Enabled = state
        btnShiftRightSuperFine.Enabled = state
        Me.ResumeLayout()
    End Sub

    Private Sub btnHome_Click(sender As Object, e As EventArgs)
        Text = "Projector Position Control (Homing...)"
        btnHome.Text = "Homing..."
        btnHome.Enabled = False
        ' Lets the new title and button text paint before Home blocks the UI thread.
        Application.DoEvents()
        Try
            mMimeliaRS.Home()
            ' Shift controls are re-enabled only once homing succeeds.
            ControlEnabledState(True)
        Catch ex As Exception
            btnHome.Text = "Home"
            btnHome.Enabled = True
            Text = "Projector Position Control (Requires Homing)"
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure the window stays in the "Requires Homing" state and the shift controls
            ' stay disabled.
            Return
        End Try

        btnHome.Text = "Home"
        btnHome.Visible = False
        txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        txtShift.Visible = True

        Text = "Projector Position Control"

        ' The knob is re-enabled only after a successful home, which reverses the KnobEnabled =
        ' False set in IsHomedReponds.
        mMimeliaRS.KnobEnabled = True
    End Sub

    Private Sub frmProjectorPositionControl_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is cancelled and the form is only hidden. The instance, the device connection
        ' and the polling thread therefore stay alive to be shown again.
        e.Cancel = True
        RefreshShiftFromAngle()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Read errors are ignored, so the box simply keeps its previous value when the angle cannot be
    ''' read.
    ''' </summary>
    Private Sub RefreshShiftFromAngle()
        Try
            txtShift.Value = mAngleOffset - mMimeliaRS.Angle
        Catch ex As Exception
        End Try
    End Sub

End Class
