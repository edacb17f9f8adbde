' Stand-in for the maker's Animatics SmartMotor stage library (VelmeRel.MotionSystems.
' SingleAxisAnimatics and VelmeRel.MotionSystems.Animatics.AnimaticsSmartMotor, not served by any
' registry): a simulated linear stage driven by a simulated SmartMotor on its port (Engine.xml
' <Device Type="AnimaticsStage" Port="COM4" Travel="500 mm" Position="250 mm"/>), whose limit
' switches are motor inputs (the LimitInput given for the far end, the other for the near end); the
' machine's other switches on motor inputs (a Start or E-Stop button) are pressed with SetInput.
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel.PortIO
Imports VelmeRel.Utility

Namespace VelmeRel.MotionSystems.Animatics

    ''' <summary>The SmartMotor: its encoder, limit inputs, brake and servo.</summary>
    Public Class AnimaticsSmartMotor

        Public Enum BaudRateValue
            BR9600 = 9600
            BR19200 = 19200
            BR38400 = 38400
            BR115200 = 115200
        End Enum

        ''' <summary>The motor input wired to the far limit switch.</summary>
        Public Enum LimitInputValue
            In2 = 2
            In3 = 3
        End Enum

        Public Enum BreakValue
            Off
            LowTorque
            Servo
        End Enum

        Public Enum MotorClassValue
            Class5
        End Enum

        ''' <summary>A limit input of the motor: whether the motor itself stops at it (Definition).</summary>
        Public Class LimitPort
            Public Enum DefinitionValue
                No
                Yes
            End Enum

            Public Property Definition As DefinitionValue = DefinitionValue.Yes
        End Class

        ''' <summary>Encoder counts per motor turn.</summary>
        Public Const CountsPerRevolution As Integer = 4000

        Private ReadOnly mOwner As SingleAxisAnimatics
        Private mTargetCounts As Integer
        Private mServoOn As Boolean = True

        Friend Sub New(Owner As SingleAxisAnimatics)
            mOwner = Owner
        End Sub

        Public ReadOnly Property PositiveLimitPort As New LimitPort
        Public ReadOnly Property NegativeLimitPort As New LimitPort
        Public Property AccelerationDeceleration As Integer
        Public Property Break As BreakValue = BreakValue.Servo

        Public ReadOnly Property MotorClass As MotorClassValue
            Get
                Return MotorClassValue.Class5
            End Get
        End Property

        Private ReadOnly Property CountsPerMicron As Double
            Get
                Dim lead As Double = If(mOwner.Leadscrew Is Nothing, 12000.0, mOwner.Leadscrew.Lead.val_as(units.length.micron))
                Return CountsPerRevolution / lead
            End Get
        End Property

        ''' <summary>The encoder position (counts).</summary>
        Public ReadOnly Property RealTimeAbsolutePosition As Integer
            Get
                Return CInt(Math.Round(mOwner.AbsolutePosition.val_as(units.length.micron) * CountsPerMicron))
            End Get
        End Property

        ''' <summary>The target position in counts (read: where the motor is).</summary>
        Public Property AbsolutePosition As Integer
            Get
                Return RealTimeAbsolutePosition
            End Get
            Set(value As Integer)
                mTargetCounts = value
            End Set
        End Property

        ''' <summary>Moves to the target position set in AbsolutePosition.</summary>
        Public Sub StartMotion()
            If Not mServoOn Then Throw New InvalidOperationException("The SmartMotor servo is off.")
            mOwner.MoveTo(New Single_w_length(CSng(mTargetCounts / CountsPerMicron), units.length.micron), New Single_w_length(100, units.length.millimeter))
        End Sub

        Public Sub DecelerateToStop()
            mOwner.StopMotion(False)
        End Sub

        ''' <summary>Whether motor input Port is active (a limit switch pressed).</summary>
        Public Function PortInputState(Port As Integer) As Boolean
            Return mOwner.InputActive(Port)
        End Function

        Public Sub ModeTorqueBreak()
            Break = BreakValue.Servo
        End Sub

        Public Sub ModePosition()
            mServoOn = True
        End Sub

        Public Sub ServoOff()
            mServoOn = False
            mOwner.StopMotion(False)
        End Sub

        Public Sub ResetAllResetableSystemFlagStates()
        End Sub

        ''' <summary>The motor's acceleration setting (counts/s²) for a linear acceleration on a leadscrew.</summary>
        Public Shared Function MotorAcceleration(Acceleration As Single_w_length, MotorClass As MotorClassValue, Leadscrew As Leadscrew) As Integer
            Dim lead As Double = If(Leadscrew Is Nothing, 12000.0, Leadscrew.Lead.val_as(units.length.micron))
            Return CInt(Math.Round(Acceleration.val_as(units.length.micron) / lead * CountsPerRevolution))
        End Function

    End Class

End Namespace

Namespace VelmeRel.MotionSystems

    Public Class SingleAxisAnimatics
        Inherits SimulatedLinearStage

        Private ReadOnly mPort As String
        Private ReadOnly mFarInput As AnimaticsSmartMotor.LimitInputValue
        Private ReadOnly mMotor As AnimaticsSmartMotor

        Public Sub New(Port As String, BaudRate As AnimaticsSmartMotor.BaudRateValue, Address As Integer, LimitInput As AnimaticsSmartMotor.LimitInputValue, Leadscrew As Leadscrew)
            MyBase.New(DeviceTravel(Port, Leadscrew), DevicePosition(Port, Leadscrew), Leadscrew)
            mPort = Port
            mFarInput = LimitInput
            mMotor = New AnimaticsSmartMotor(Me)
        End Sub

        ''' <summary>The simulated SmartMotor on the port, or Nothing (the stage then refuses to move).</summary>
        Private Shared Function Device(Port As String) As VelmeRel.Engine.SimulatedDevice
            Return VelmeRel.Engine.SimulatedDevice.OnPort(Port, "AnimaticsStage")
        End Function

        Private Shared Function DeviceTravel(Port As String, Leadscrew As Leadscrew) As Single_w_length
            Dim fallback As String = If(Leadscrew Is Nothing, "500 mm", Leadscrew.Length.ToString())
            Dim d As VelmeRel.Engine.SimulatedDevice = Device(Port)
            Return New Single_w_length(If(d Is Nothing, fallback, d.Setting("Travel", fallback)))
        End Function

        Private Shared Function DevicePosition(Port As String, Leadscrew As Leadscrew) As Single_w_length
            Dim travel As Single_w_length = DeviceTravel(Port, Leadscrew)
            Dim middle As String = (travel.val / 2).ToString(Globalization.CultureInfo.InvariantCulture) & " " & travel.unit.abbr
            Dim d As VelmeRel.Engine.SimulatedDevice = Device(Port)
            Return New Single_w_length(If(d Is Nothing, middle, d.Setting("Position", middle)))
        End Function

        ''' <summary>Every move first checks that the SmartMotor answers on its port.</summary>
        Protected Overrides Sub BeforeMotion()
            If Not SerialIO.ComPortExists(mPort) Then Throw New SerialIO.Exceptions.PortDoesNotExist(mPort, "No Animatics SmartMotor is connected.")
            If Device(mPort) Is Nothing Then Throw New SerialIO.Exceptions.PortNotAvailable(mPort, "The device on this port is not an Animatics SmartMotor.")
        End Sub

        Public ReadOnly Property Motor1 As AnimaticsSmartMotor
            Get
                Return mMotor
            End Get
        End Property

        Protected Overrides ReadOnly Property FarLimitValue As IMotionSystem.LimitValue
            Get
                Return If(mFarInput = AnimaticsSmartMotor.LimitInputValue.In3, IMotionSystem.LimitValue.In3, IMotionSystem.LimitValue.In2)
            End Get
        End Property

        Protected Overrides ReadOnly Property NearLimitValue As IMotionSystem.LimitValue
            Get
                Return If(mFarInput = AnimaticsSmartMotor.LimitInputValue.In3, IMotionSystem.LimitValue.In2, IMotionSystem.LimitValue.In3)
            End Get
        End Property

        ''' <summary>Whether motor input Port is active: for 2 and 3 the switch at its end of travel, else a switch pressed with SetInput.</summary>
        Friend Function InputActive(Port As Integer) As Boolean
            If Port = CInt(mFarInput) Then Return FarLimitTripped
            If Port = 2 OrElse Port = 3 Then Return NearLimitTripped
            Dim d As VelmeRel.Engine.SimulatedDevice = Device(mPort)
            Dim pressed As Object = Nothing
            Return d IsNot Nothing AndAlso d.State.TryGetValue("In" & Port, pressed) AndAlso CBool(pressed)
        End Function

        ''' <summary>Presses (Active) or releases the switch wired to motor input Input of the SmartMotor on Port.</summary>
        Public Shared Sub SetInput(Port As String, Input As Integer, Active As Boolean)
            Dim d As VelmeRel.Engine.SimulatedDevice = Device(Port)
            If d Is Nothing Then Throw New ArgumentException("No Animatics SmartMotor is simulated on " & Port & ".")
            d.State("In" & Input) = Active
        End Sub

    End Class

End Namespace
