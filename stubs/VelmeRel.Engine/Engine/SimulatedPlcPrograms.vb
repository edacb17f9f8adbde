' Stand-in for the PLC programs of the maker's machines (not served by any registry): when Engine.xml
' names a PLC (<Device Type="TtsmPlc" Port="COM1" Address="1" DeviceId="950" PlcType="1093"
' Firmware="8194"/>), the simulated PLC of that port and station (VelmeRel.Modbus.SimulatedPlc)
' gets the identity registers and the command program of that machine.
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
