Imports Mimelia.Motion.Simulation
Imports VelmeRel.MotionSystems
Imports VelmeRel.PortIO

' The simulated ports are shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MimeliaRSTests

    ''' <summary>L1, as frmProjectorPositionControl drives the projector's rotary stage.</summary>
    <Fact>
    Public Sub L1_FindsInitsHomesRotatesAndShutsDownTheStage()
        SimulatedPorts.Attach("COM11", SimulatedDevice.RotaryStage(4242))
        Try
            ' Single throws unless exactly one discovered device has serial number 4242, so the
            ' test also fails if discovery lists the attached stage twice or not at all.
            Dim found = MimeliaRS.ConnectedDevices().Single(Function(d) d.SerialNumber = 4242)
            Assert.Equal("COM11", found.ComPort)
            Assert.Equal("X-RST120AK-03", found.Model)
            Dim stage As New MimeliaRS(found.ComPort, found.SerialNumber)
            stage.Init()
            ' The configuration comes from a resource embedded in the MimeliaRS assembly. If the
            ' resource name no longer matches, GetManifestResourceStream returns Nothing and the
            ' StreamReader constructor throws.
            Using reader As New IO.StreamReader(GetType(MimeliaRS).Assembly.GetManifestResourceStream("VelmeRel.MotionSystems.Mimelia_X-RST120AK-03_Configuration.json"))
                stage.DeviceState = reader.ReadToEnd()
            End Using
            ' 120 is asserted only after DeviceState is assigned, so the test expects the loaded
            ' configuration to set the maximum angle.
            Assert.Equal(120.0, CDbl(stage.MaximumAngle), 3)

            stage.Home()
            Assert.True(stage.IsHomed)
            Assert.Equal(0.0, CDbl(stage.Angle), 3)
            stage.RotateAxisAbsolute(30)
            ' 30 absolute, then −12.5 relative, gives 30 − 12.5 = 17.5, the angle checked below.
            stage.RotateAxisRelative(-12.5F)
            Assert.Equal(17.5, CDbl(stage.Angle), 3)

            stage.MinimumAngle = 5
            stage.MaximumAngle = 100
            Assert.Equal(5.0, CDbl(stage.MinimumAngle), 3)
            Assert.Equal(100.0, CDbl(stage.MaximumAngle), 3)
            stage.KnobEnabled = False
            Assert.False(stage.KnobEnabled)
            stage.KnobEnabled = True
            Assert.True(stage.KnobEnabled)

            stage.ShutDown()
            ' ShutDown must release the port, or a later Init on COM11 could not open it.
            Assert.True(SerialIO.ComPortAvailable("COM11"))
            ' A shut-down stage can be initialised again.
            stage.Init()
            ' The angle is still 17.5 after a shutdown and a new Init, so Init is expected to
            ' neither home nor zero the position.
            Assert.Equal(17.5, CDbl(stage.Angle), 3)
            stage.ShutDown()
        Finally
            SimulatedPorts.Detach("COM11")
        End Try
    End Sub

    <Fact>
    Public Sub Init_RefusesOtherFirmwareAnUnknownSerialNumberAndAMissingPort()
        SimulatedPorts.Attach("COM12", SimulatedDevice.RotaryStage(1, "7.40.16071"))
        SimulatedPorts.Attach("COM13", SimulatedDevice.RotaryStage(2))
        Try
            ' xUnit's Assert.Throws(Of Exception) passes only for exactly Exception, not a
            ' subclass, so these checks pin the exception type as well as the message.
            Assert.Contains("firmware version: 7.40.16071", Assert.Throws(Of Exception)(Sub() Call New MimeliaRS("COM12").Init()).Message)
            Assert.True(SerialIO.ComPortAvailable("COM12"))
            ' The device on COM13 reports serial number 2, so asking for 99 must be refused.
            Assert.Contains("Serial Number 99", Assert.Throws(Of Exception)(Sub() Call New MimeliaRS("COM13", 99).Init()).Message)
            ' The port is closed again, so a later Init can open it.
            Assert.True(SerialIO.ComPortAvailable("COM13"))
            ' COM14 is never attached, so the failure must be the port-specific exception rather
            ' than a plain Exception.
            Assert.Throws(Of SerialIO.Exceptions.PortDoesNotExist)(Sub() Call New MimeliaRS("COM14").Init())
        Finally
            SimulatedPorts.Detach("COM12")
            SimulatedPorts.Detach("COM13")
        End Try
    End Sub

    <Fact>
    Public Sub RefusesLimitsOutside0To359AMovePastTheLimitAndAForeignState()
        SimulatedPorts.Attach("COM15", SimulatedDevice.RotaryStage(3))
        Dim stage As New MimeliaRS("COM15")
        Try
            stage.Init()
            stage.Home()
            ' 360 and −1 lie just outside 0 to 359. The next asserts show that a refused value
            ' leaves the defaults of 359 and 0 unchanged.
            Assert.Throws(Of Exception)(Sub() stage.MaximumAngle = 360)
            Assert.Throws(Of Exception)(Sub() stage.MinimumAngle = -1)
            Assert.Equal(359.0, CDbl(stage.MaximumAngle), 3)
            Assert.Equal(0.0, CDbl(stage.MinimumAngle), 3)

            stage.MaximumAngle = 90
            ' With the maximum at 90, the device must refuse the move to 91, and the stage stays
            ' at 0 from homing.
            Assert.Throws(Of Mimelia.Motion.CommandFailedException)(Sub() stage.RotateAxisAbsolute(91))
            Assert.Equal(0.0, CDbl(stage.Angle), 3)

            Assert.Throws(Of Exception)(Sub() stage.DeviceState = " ")
            ' The state text carries the firmware version. Swapping it yields a state from other
            ' firmware, which must be refused with the fixed message.
            Dim foreign As String = stage.DeviceState.Replace("7.39.16071", "7.40.16071")
            Assert.Equal("There was an error setting the DeviceState.", Assert.Throws(Of Exception)(Sub() stage.DeviceState = foreign).Message)
        Finally
            stage.ShutDown()
            SimulatedPorts.Detach("COM15")
        End Try
    End Sub

End Class
