' Stand-in for the maker's VelmeRel.Modbus PLC device library (not served by any registry):
' PanasonicDevice and its MODBUS and MEWTOCOL forms exchange registers in process with the
' SimulatedPlc of their port and station instead of over a serial line.
Imports VelmeRel.PortIO

Namespace VelmeRel.Modbus

    Public MustInherit Class PanasonicDevice

        Private ReadOnly mPort As String
        Private ReadOnly mAddress As Integer
        Private mPlc As SimulatedPlc

        ' The baud rate has no meaning in process; it is taken as the real device takes it.
        Protected Sub New(port As String, baudRate As SerialIO.BaudRateValue, address As Integer)
            mPort = port
            mAddress = address
        End Sub

        ' Opens the port to the PLC station.
        Public Sub Init()
            mPlc = SimulatedPlc.Station(mPort, mAddress)
        End Sub

        Public Sub ShutDown()
            mPlc = Nothing
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return mPlc IsNot Nothing
            End Get
        End Property

        Public Function Read(address As Short) As Short
            Return Read(address, 1)(0)
        End Function

        Public Function Read(address As Short, count As Integer) As Short()
            Return OpenPlc().Read(address, count)
        End Function

        Public Sub Write(address As Short, value As Short)
            Write(address, New Short() {value})
        End Sub

        Public Sub Write(address As Short, values As Short())
            OpenPlc().Write(address, values)
        End Sub

        Private Function OpenPlc() As SimulatedPlc
            Dim plc As SimulatedPlc = mPlc
            If plc Is Nothing Then Throw New InvalidOperationException("The PLC on " & mPort & " is not open: call Init first.")
            Return plc
        End Function

    End Class

    ' MODBUS RTU: the PLC's data registers are its holding registers.
    Public Class PanasonicModbusDevice
        Inherits PanasonicDevice

        Public Sub New(port As String, baudRate As SerialIO.BaudRateValue, address As Integer)
            MyBase.New(port, baudRate, address)
        End Sub

    End Class

    ' MEWTOCOL-COM: the same data registers, addressed as DT words.
    Public Class PanasonicMewtocolDevice
        Inherits PanasonicDevice

        Public Sub New(port As String, baudRate As SerialIO.BaudRateValue, address As Integer)
            MyBase.New(port, baudRate, address)
        End Sub

    End Class

End Namespace
