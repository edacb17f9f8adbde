' Stand-in for the PLC programs of the maker's machines (not served by any registry): when Engine.xml
' names a PLC (<Device Type="TtsmPlc" Port="COM1" Address="1" DeviceId="950" PlcType="1093"
' Firmware="8194"/> or <Device Type="IsmPlc" Port="COM1" Alarm="0" Warning="0"/>), the simulated PLC
' of that port and station (VelmeRel.Modbus.SimulatedPlc) gets the registers and the command program
' of that machine.
Imports System.Globalization
Imports VelmeRel.Modbus

Namespace VelmeRel.Engine

    Friend NotInheritable Class SimulatedPlcPrograms

        Private Sub New()
        End Sub

        Public Shared Sub LoadAll(Settings As StationSettings)
            For Each d As StationSettings.DeviceSettings In Settings.DevicesOfType("TtsmPlc")
                LoadTtsm(SimulatedPlc.Station(d.Attribute("Port", "COM1"), Integer.Parse(d.Attribute("Address", "1"), CultureInfo.InvariantCulture)), d)
            Next
            For Each d As StationSettings.DeviceSettings In Settings.DevicesOfType("IsmPlc")
                LoadIsm(SimulatedPlc.Station(d.Attribute("Port", "COM1"), Integer.Parse(d.Attribute("Address", "1"), CultureInfo.InvariantCulture)), d)
            Next
        End Sub

        ' The PLCs' input scans (a timer that nothing references is collected).
        Private Shared ReadOnly mInputScans As New List(Of Threading.Timer)

        ''' <summary>
        ''' The ISM PLC: alarm and warning in 27-28 (Engine.xml Alarm and Warning set them at start),
        ''' status in 29 (2 pins retracted, 4 pins extended, 8 vacuum, 16 external light, 32
        ''' internal light, 64 grating up, 128 pins initialized). Commands in register 0: 2 set an
        ''' output (1 external light, 2 internal light, 3 vacuum; then 0 or 1), 3 pins (1 extend,
        ''' 0 retract), 4 initialize the pins (they end retracted), 6 reset alarms and warnings,
        ''' 8 power-on defaults. The grating sensor is scanned every 100 ms: it is on while the
        ''' fringe stage is within 1 mil of the top of its travel.
        ''' </summary>
        Private Shared Sub LoadIsm(Plc As SimulatedPlc, Device As StationSettings.DeviceSettings)
            Dim number = Function(name As String) CShort(Integer.Parse(Device.Attribute(name, "0"), CultureInfo.InvariantCulture))
            Plc.Write(27, {number("Alarm"), number("Warning")})
            Dim outputs As Integer = 2
            Dim publish = Sub()
                              Dim fringe As Drivers.IMotionDriver = DriverMgr.singleton.FringeMotionIfStarted()
                              Dim up As Boolean = fringe Is Nothing OrElse fringe.abs_pos().val_as(VelmeRel.Utility.units.length.mil()) < 1
                              Plc.Write(29, {CShort(outputs Or If(up, 64, 0))})
                          End Sub
            publish()
            Dim outputBits As Integer() = {0, 16, 32, 8}
            Plc.DefineCommand(2, Function(args)
                                     If args(0) >= 1 AndAlso args(0) <= 3 Then
                                         outputs = If(args(1) <> 0, outputs Or outputBits(args(0)), outputs And Not outputBits(args(0)))
                                         publish()
                                     End If
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(3, Function(args)
                                     outputs = (outputs And Not 6) Or If(args(0) = 1, 4, 2)
                                     publish()
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(4, Function(args)
                                     outputs = (outputs And Not 6) Or 128 Or 2
                                     publish()
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(6, Function(args)
                                     Plc.Write(27, {CShort(0), CShort(0)})
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(8, Function(args)
                                     outputs = 2
                                     Plc.Write(27, {CShort(0), CShort(0)})
                                     publish()
                                     Return New Short() {}
                                 End Function)
            SyncLock mInputScans
                mInputScans.Add(New Threading.Timer(Sub(state) publish(), Nothing, 100, 100))
            End SyncLock
        End Sub

        ''' <summary>
        ''' The TTSM-JS PLC: identity in registers 20 (device id), 21 (firmware), 22-24 (firmware
        ''' date), 25 (PLC type); alarm, warning and status in 27-29 (status bit 0: scanning light);
        ''' stage cycle counter reset date in 30-32 and count in 33. Commands in register 0: 2 light
        ''' (subcommand 1, on/off), 6 reset alarms and warnings, 7 count a stage cycle, 8 power-on
        ''' defaults, 9 reset the cycle counter (year, month, day).
        ''' </summary>
        Private Shared Sub LoadTtsm(Plc As SimulatedPlc, Device As StationSettings.DeviceSettings)
            Dim number = Function(name As String, fallback As Integer) CShort(Integer.Parse(Device.Attribute(name, fallback.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture))
            Plc.Write(20, {number("DeviceId", 950), number("Firmware", 8194), CShort(2020), CShort(1), CShort(1), number("PlcType", 1093)})
            Plc.Write(27, {number("Alarm", 0), number("Warning", 0), CShort(0)})
            Dim today As DateTime = DateTime.Today
            Plc.Write(30, {CShort(today.Year), CShort(today.Month), CShort(today.Day), CShort(0)})
            ' The program keeps its own status and count (a program must not read through the scan).
            Dim status As Short = 0
            Dim cycles As Short = 0
            Plc.DefineCommand(2, Function(args)
                                     If args(0) = 1 Then
                                         status = If(args(1) <> 0, CShort(status Or 1), CShort(status And Not 1))
                                         Plc.Write(29, {status})
                                     End If
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(6, Function(args)
                                     Plc.Write(27, {CShort(0), CShort(0)})
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(7, Function(args)
                                     cycles = CShort(cycles + 1)
                                     Plc.Write(33, {cycles})
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(8, Function(args)
                                     status = 0
                                     Plc.Write(27, {CShort(0), CShort(0), CShort(0)})
                                     Return New Short() {}
                                 End Function)
            Plc.DefineCommand(9, Function(args)
                                     cycles = 0
                                     Plc.Write(30, {args(0), args(1), args(2), CShort(0)})
                                     Return New Short() {}
                                 End Function)
        End Sub

    End Class

End Namespace
