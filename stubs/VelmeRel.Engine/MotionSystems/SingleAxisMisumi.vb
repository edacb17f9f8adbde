' Stand-in for the maker's Misumi single-axis stage library (VelmeRel.MotionSystems.SingleAxisMisumi
' and its C1 controller, not served by any registry): the stage on its port is a simulated linear
' stage (Engine.xml <Device Type="MisumiStage" Port="COM2" Travel="100 mm" Position="50 mm"
' SpeedLimit="300"/>). Speeds are given as percent of the controller's speed limit (mm/s).
Imports VelmeRel.PortIO
Imports VelmeRel.Utility

Namespace VelmeRel.MotionSystems

    ''' <summary>The Misumi C1 controller: its parameters and the current position.</summary>
    Public Class MisumiC1

        Public Enum ParameterNumberValue
            TopLimit = 1
            SpeedLimit = 2
            CurrentSpeed = 3
            Acceleration = 4
            Deceleration = 5
        End Enum

        Private ReadOnly mOwner As SingleAxisMisumi
        Private ReadOnly mParameters As New Dictionary(Of ParameterNumberValue, Integer)

        Friend Sub New(Owner As SingleAxisMisumi, Travel As Single_w_length, SpeedLimit As Integer)
            mOwner = Owner
            mParameters(ParameterNumberValue.TopLimit) = CInt(Math.Floor(Travel.val_as(units.length.millimeter)))
            mParameters(ParameterNumberValue.SpeedLimit) = SpeedLimit
            mParameters(ParameterNumberValue.CurrentSpeed) = 40
            mParameters(ParameterNumberValue.Acceleration) = 100
            mParameters(ParameterNumberValue.Deceleration) = 100
        End Sub

        Public Property Parameter(Number As ParameterNumberValue) As Integer
            Get
                Return mParameters(Number)
            End Get
            Set(value As Integer)
                If Number = ParameterNumberValue.CurrentSpeed OrElse Number = ParameterNumberValue.Acceleration OrElse Number = ParameterNumberValue.Deceleration Then
                    If value < 1 OrElse value > 100 Then Throw New ArgumentOutOfRangeException(Number.ToString(), value, "The Misumi C1 takes 1 to 100 percent.")
                End If
                mParameters(Number) = value
            End Set
        End Property

        ''' <summary>The stage position in millimetres.</summary>
        Public ReadOnly Property CurrentPosition As Single
            Get
                Return mOwner.Stage.AbsolutePosition.val_as(units.length.millimeter)
            End Get
        End Property

    End Class

    Public Class SingleAxisMisumi

        Public Event HomeSequenceComplete(sender As Object)
        Public Event PositionChanged(sender As Object, Position As Single_w_length)

        Private ReadOnly mPort As String
        Private mStage As SimulatedLinearStage
        Private mC1 As MisumiC1

        Public Sub New(Port As String)
            mPort = Port
        End Sub

        ''' <summary>The stage on the port (found when first used).</summary>
        Friend ReadOnly Property Stage As SimulatedLinearStage
            Get
                If mStage Is Nothing Then Connect()
                Return mStage
            End Get
        End Property

        Private Sub Connect()
            If Not SerialIO.ComPortExists(mPort) Then Throw New SerialIO.Exceptions.PortDoesNotExist(mPort, "No Misumi stage controller is connected.")
            Dim device As VelmeRel.Engine.SimulatedDevice = VelmeRel.Engine.SimulatedDevice.OnPort(mPort, "MisumiStage")
            If device Is Nothing Then Throw New SerialIO.Exceptions.PortNotAvailable(mPort, "The device on this port is not a Misumi stage controller.")
            Dim stage As SimulatedLinearStage = Nothing
            Dim known As Object = Nothing
            If device.State.TryGetValue("Stage", known) Then
                stage = DirectCast(known, SimulatedLinearStage)
            Else
                stage = New SimulatedLinearStage(New Single_w_length(device.Setting("Travel", "100 mm")), New Single_w_length(device.Setting("Position", "50 mm")))
                device.State("Stage") = stage
            End If
            mC1 = New MisumiC1(Me, stage.Travel, Integer.Parse(device.Setting("SpeedLimit", "300")))
            AddHandler stage.PositionChanged, Sub(p) RaiseEvent PositionChanged(Me, p)
            AddHandler stage.HomingSequenceComplete, Sub() RaiseEvent HomeSequenceComplete(Me)
            mStage = stage
        End Sub

        Public ReadOnly Property MisumiC1 As MisumiC1
            Get
                If mC1 Is Nothing Then Connect()
                Return mC1
            End Get
        End Property

        ''' <summary>When False, moves return only once the stage has arrived.</summary>
        Public Property AsynchronousMotion As Boolean
            Get
                Return Stage.AsynchronousMotion
            End Get
            Set(value As Boolean)
                Stage.AsynchronousMotion = value
            End Set
        End Property

        ''' <summary>Homes to the bottom of travel (HomeSequenceComplete when done).</summary>
        Public Sub Home()
            Stage.Home(SpeedOf(MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed)), IMotionSystem.LimitValue.NearLimit, New Single_w_length(0, units.length.millimeter), 0)
        End Sub

        Private Function SpeedOf(Percent As Integer) As Single_w_length
            Return New Single_w_length(MisumiC1.Parameter(MisumiC1.ParameterNumberValue.SpeedLimit) * Math.Max(1, Percent) / 100.0F, units.length.millimeter)
        End Function

        Private Sub CheckRange(Target As Single_w_length)
            Dim mm As Single = Target.val_as(units.length.millimeter)
            If mm < 0 OrElse mm > MisumiC1.Parameter(MisumiC1.ParameterNumberValue.TopLimit) Then
                Throw New ArgumentOutOfRangeException("Position", mm, "The Misumi stage travels from 0 to " & MisumiC1.Parameter(MisumiC1.ParameterNumberValue.TopLimit) & " mm.")
            End If
        End Sub

        Public Sub MoveTo(Position As Single_w_length)
            MoveTo(Position, MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed), MisumiC1.Parameter(MisumiC1.ParameterNumberValue.Acceleration), MisumiC1.Parameter(MisumiC1.ParameterNumberValue.Deceleration))
        End Sub

        Public Sub MoveTo(Position As Single_w_length, SpeedPercent As Integer, AccelerationPercent As Integer, DecelerationPercent As Integer)
            CheckRange(Position)
            Stage.MoveTo(Position, SpeedOf(SpeedPercent))
        End Sub

        Public Sub MoveFarther(Distance As Single_w_length, SpeedPercent As Integer, AccelerationPercent As Integer, DecelerationPercent As Integer)
            MoveTo(New Single_w_length(MisumiC1.CurrentPosition + Distance.val_as(units.length.millimeter), units.length.millimeter), SpeedPercent, AccelerationPercent, DecelerationPercent)
        End Sub

        Public Sub MoveNearer(Distance As Single_w_length, SpeedPercent As Integer, AccelerationPercent As Integer, DecelerationPercent As Integer)
            MoveTo(New Single_w_length(MisumiC1.CurrentPosition - Distance.val_as(units.length.millimeter), units.length.millimeter), SpeedPercent, AccelerationPercent, DecelerationPercent)
        End Sub

        ''' <summary>Jogs up at the current speed until StopMotion (or the top limit).</summary>
        Public Sub JogFarther()
            Stage.FreeRunFarther(SpeedOf(MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed)))
        End Sub

        Public Sub JogNearer()
            Stage.FreeRunNearer(SpeedOf(MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed)))
        End Sub

        Public Sub StopMotion()
            Stage.StopFreeRun()
        End Sub

    End Class

End Namespace
