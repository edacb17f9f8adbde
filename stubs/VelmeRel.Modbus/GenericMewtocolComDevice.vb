' Stand-in for the maker's VelmeRel.Modbus GenericMewtocolComDevice (not served by any registry): a
' MEWTOCOL-COM PLC on a serial port, which exchanges its data registers in process with the
' SimulatedPlc of its port and station, as the other Panasonic devices of this library do.
Imports VelmeRel.PortIO

Namespace VelmeRel.Modbus

    Public Class GenericMewtocolComDevice
        Inherits PanasonicDevice

        Public Sub New(port As String, baudRate As SerialIO.BaudRateValue, address As Integer)
            MyBase.New(port, baudRate, address)
        End Sub

    End Class

End Namespace
