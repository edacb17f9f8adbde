Imports System.Threading
Imports Mimelia.Motion.Simulation
Imports VelmeRel.MotionSystems
Imports VelmeRel.PortIO
Imports VelmeRel.Utility

Public Class MultiAxisMimeliaTests
    ''' <summary>
    ''' Lengths and speeds are both built with this millimetre unit, and positions from events and
    ''' properties are read back in it.
    ''' </summary>
    Private Shared ReadOnly mm As units.length = units.length.millimeter()

    ''' <summary>L2: the lockstep stage through IMotionSystem, on the simulated two-axis controller.</summary>
    <Fact>
    Public Sub L2_HomesMovesFreeRunsAndRaisesPositionAndLimitEvents()
        SimulatedPorts.Attach("COM21", SimulatedDevice.LockstepController(7))
        Dim controller As New MultiAxisMimelia("COM21", MimeliaXMCC.BaudRateValue._115200)
        Dim stage As IMotionSystem = controller
        ' Concurrent queues are used because the handlers run on threads other than the test's, as
        ' Eventually's summary notes.
        Dim limits As New Concurrent.ConcurrentQueue(Of String)
        Dim positions As New Concurrent.ConcurrentQueue(Of Single)
        Dim homed As New ManualResetEventSlim
        AddHandler stage.LimitTripped, Sub(limit) limits.Enqueue(limit.ToString() & " tripped")
        AddHandler stage.LimitCleared, Sub(limit) limits.Enqueue(limit.ToString() & " cleared")
        AddHandler stage.PositionChanged, Sub(position) positions.Enqueue(position.val_as(mm))
        AddHandler stage.HomingSequenceComplete, Sub() homed.Set()
        Try
            controller.Init()
            stage.MonitorLimits = True
            stage.MonitorPosition = True
            ' Home returns while homing goes on, which is why the in-progress flag is checked at
            ' once and completion is awaited through the event for up to 10 s.
            stage.Home(Speed(1), IMotionSystem.LimitValue.FarLimit, Length(0), 0)
            Assert.True(stage.HomingSequenceInProgress)
            Assert.True(homed.Wait(10000))
            Assert.True(stage.Homed AndAlso stage.FarLimitTripped)
            Assert.True(Eventually(Function() limits.Contains("FarLimit tripped")))

            ' With asynchronous motion off, MoveTo returns only after the move, so the position
            ' can be asserted straight away.
            stage.AsynchronousMotion = False
            stage.MoveTo(Length(2), Speed(20))
            Assert.Equal(2.0, CDbl(stage.AbsolutePosition.val_as(mm)), 2)
            ' LastIndexOf gives −1 until a cleared entry exists, so this holds only once "FarLimit
            ' cleared" follows "FarLimit tripped".
            Assert.True(Eventually(Function() limits.ToList().LastIndexOf("FarLimit cleared") > limits.ToList().IndexOf("FarLimit tripped")))
            Assert.True(Eventually(Function() positions.Any(Function(p) Math.Abs(p - 2) < 0.01)))
            stage.MoveNearer(Length(1), Speed(20))
            stage.MoveFarther(Length(0.5), Speed(20))
            ' 2 + 1 − 0.5 = 2.5: moving nearer raises the absolute position, counted from the
            ' far-limit home at 0.
            Assert.Equal(2.5, CDbl(stage.AbsolutePosition.val_as(mm)), 2)

            stage.FreeRunNearer(Speed(5))
            Thread.Sleep(300)
            stage.StopFreeRun()
            Dim stopped As Integer = stage.StepPosition
            ' Five mm/s for about 300 ms adds roughly 1.5 mm to 2.5. The range from 2.6 to 5
            ' leaves room for timing slack.
            Assert.InRange(stage.AbsolutePosition.val_as(mm), 2.6F, 5.0F)
            Thread.Sleep(100)
            ' An unchanged step count 100 ms later shows that StopFreeRun has actually halted the
            ' axes.
            Assert.Equal(stopped, stage.StepPosition)

            stage.MoveToNearLimit(Speed(100))
            Assert.True(stage.NearLimitTripped)
            Assert.True(Eventually(Function() limits.Contains("NearLimit tripped")))
            ' Both axes moved in lockstep to the end of the 100 mm stage.
            Assert.Equal({2099737, 2099737}, stage.StepPositions)
        Finally
            controller.ShutDown()
            Assert.True(SerialIO.ComPortAvailable("COM21"))
            SimulatedPorts.Detach("COM21")
        End Try
    End Sub

    <Fact>
    Public Sub Homing_EndsInMotionAbortedOrExceptionRaised()
        SimulatedPorts.Attach("COM26", SimulatedDevice.LockstepController(8))
        Dim controller As New MultiAxisMimelia("COM26", MimeliaXMCC.BaudRateValue._115200)
        Dim stage As IMotionSystem = controller
        Dim aborted As New ManualResetEventSlim
        Dim failed As New ManualResetEventSlim
        AddHandler stage.MotionAborted, Sub() aborted.Set()
        AddHandler stage.ExceptionRaised, Sub(e) failed.Set()
        Try
            controller.Init()
            stage.Home(Speed(1), IMotionSystem.LimitValue.FarLimit, Length(0), 0)
            ' Aborting right after Home must end in the MotionAborted event, with the stage
            ' neither homed nor moving.
            stage.AbortMotion()
            Assert.True(aborted.Wait(5000))
            Assert.False(stage.Homed OrElse stage.IsMoving)

            ' The controller stops answering: the homing thread's failure arrives as an event.
            SimulatedPorts.Attach("COM26", Nothing)
            ' The port now has no answering device, so the failure on the homing thread must come
            ' back through ExceptionRaised instead of being thrown by Home.
            stage.Home(Speed(1), IMotionSystem.LimitValue.FarLimit, Length(0), 0)
            Assert.True(failed.Wait(10000))
        Finally
            controller.ShutDown()
            SimulatedPorts.Detach("COM26")
        End Try
    End Sub

    <Fact>
    Public Sub Moves_RefuseNegativeTargetsAndSpeeds()
        ' COM29 is never attached and Init is never called, so these refusals must come from the
        ' argument checks before any port is used. A speed of 0 is refused as well as negative
        ' values.
        Dim stage As IMotionSystem = New MultiAxisMimelia("COM29", MimeliaXMCC.BaudRateValue._115200)
        Assert.Throws(Of Exception)(Sub() stage.MoveTo(Length(-1), Speed(1)))
        Assert.Throws(Of Exception)(Sub() stage.MoveToStep(-1, Speed(1)))
        Assert.Throws(Of Exception)(Sub() stage.MoveNearer(Length(1), Speed(0)))
    End Sub

    <Fact>
    Public Sub ControllerInit_RefusesAnotherStageAnotherAxisCountAndASilentPort()
        SimulatedPorts.Attach("COM22", SimulatedDevice.LockstepController(1, 70735))
        ' The controller reports one axis while InitError asks for two.
        SimulatedPorts.Attach("COM23", SimulatedDevice.LockstepController(2, axisCount:=1))
        SimulatedPorts.Attach("COM24", Nothing)
        Try
            Assert.Contains("Incorrect stage (50mm", InitError("COM22"))
            ' A refused Init closes the port again, so a retry gets the same answer.
            Assert.Contains("Incorrect stage (50mm", InitError("COM22"))
            Assert.Contains("(1-axis) does not match", InitError("COM23"))
            ' A one-axis controller that Init accepts homes without the lockstep check.
            Dim oneAxis As New MimeliaXMCC("COM23")
            oneAxis.Init(1, MimeliaXMCC.StageLengthValue._100mm)
            oneAxis.Home()
            oneAxis.ShutDown()
            ' A port attached with Nothing never answers, so Init reports that it cannot
            ' communicate.
            Assert.Contains("Cannot communicate", InitError("COM24"))
            Assert.Throws(Of SerialIO.Exceptions.PortDoesNotExist)(Sub() Call New MimeliaXMCC("COM25").Init(2, MimeliaXMCC.StageLengthValue._100mm))
        Finally
            SimulatedPorts.Detach("COM22")
            SimulatedPorts.Detach("COM23")
            SimulatedPorts.Detach("COM24")
        End Try
    End Sub

    Private Shared Function InitError(Port As String) As String
        ' Always asks for two axes and a 100 mm stage. It returns the message of an exception that
        ' must be exactly Exception, because xUnit does not accept subclasses here.
        Return Assert.Throws(Of Exception)(Sub() Call New MimeliaXMCC(Port).Init(2, MimeliaXMCC.StageLengthValue._100mm)).Message
    End Function

    Private Shared Function Length(Millimeters As Single) As Single_w_length
        Return New Single_w_length(Millimeters, mm)
    End Function

    Private Shared Function Speed(MillimetersPerSecond As Single) As Single_w_length
        ' The speed carries a length unit, so a value of n here means n mm per second.
        Return New Single_w_length(MillimetersPerSecond, mm)
    End Function

    ''' <summary>Waits up to 10 s for Condition, which the events fill from pool threads.</summary>
    Private Shared Function Eventually(Condition As Func(Of Boolean)) As Boolean
        ' Polls every 20 ms for up to 10 s and returns False instead of throwing, so the caller's
        ' Assert.True reports the failure.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 10000
            If Condition() Then Return True
            Thread.Sleep(20)
        End While
        Return False
    End Function

End Class
