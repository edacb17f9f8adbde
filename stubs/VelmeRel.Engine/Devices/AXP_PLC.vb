' Stand-in for the maker's AXP oven PLC (VelmeRel.Devices.AXP_PLC, not served by any registry): the
' PLC of 002 (VelmeRel.Devices.PLC) with the oven's heater power modes and the warning codes its
' driver reports (DriverMessage.Code).
Namespace VelmeRel.Devices

    Public Class AXP_PLC
        Inherits PLC

        ''' <summary>How the PID loop drives the bottom heater zones.</summary>
        Public Enum PidPowerModeEnum
            Standard = 0
            InnerOuterBalanced = 1
            MaxHeating = 2
        End Enum

        ''' <summary>Warning codes of the oven (lids open).</summary>
        Public Enum BLR_WNG As ULong
            WARNING_OVEN_LID_OPEN = &H10UL
            WARNING_GLASS_LID_OPEN = &H20UL
        End Enum

        Public Sub New(SerialPort As String, BaudRate As VelmeRel.PortIO.SerialIO.BaudRateValue, ModbusDeviceAddress As Byte)
            MyBase.New(SerialPort, BaudRate, ModbusDeviceAddress, PLCProtocol.MODBUS)
        End Sub

    End Class

End Namespace
