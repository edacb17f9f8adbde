' Stand-in for the computer's serial ports (part of the VelmeRel.PortIO stand-in): the simulated
' ports that SerialIO lists and opens, each with the simulated device attached to it.
Namespace VelmeRel.PortIO

    ''' <summary>
    ''' A device on a simulated serial port. Respond gets each line the host transmits, without its
    ''' line end, and returns the text the device sends back (with its own line end), or Nothing.
    ''' </summary>
    Public Interface ISimulatedSerialDevice
        Function Respond(Line As String) As String
    End Interface

    ''' <summary>
    ''' The simulated serial ports of this process, by name (case-insensitive). A test or the program's
    ''' start attaches a device to a port name; the port then exists for SerialIO.
    ''' </summary>
    Public NotInheritable Class SimulatedPorts

        Friend Class Port
            Public Device As ISimulatedSerialDevice
            Public BaudRate As Integer
            Public IsOpen As Boolean
        End Class

        Private Shared ReadOnly mPorts As New Dictionary(Of String, Port)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Makes PortName exist with Device (Nothing for a port with nothing connected) listening at
        ''' BaudRate bits per second. Attaching to an existing port replaces its device.
        ''' </summary>
        Public Shared Sub Attach(PortName As String, Device As ISimulatedSerialDevice, Optional BaudRate As Integer = 115200)
            SyncLock mPorts
                Dim port As Port = Nothing
                If Not mPorts.TryGetValue(PortName, port) Then
                    port = New Port()
                    mPorts.Add(PortName, port)
                End If
                port.Device = Device
                port.BaudRate = BaudRate
            End SyncLock
        End Sub

        Public Shared Sub Detach(PortName As String)
            SyncLock mPorts
                mPorts.Remove(PortName)
            End SyncLock
        End Sub

        Public Shared Function Device(PortName As String) As ISimulatedSerialDevice
            Dim port As Port = Find(PortName)
            Return If(port Is Nothing, Nothing, port.Device)
        End Function

        Friend Shared Function Names() As List(Of String)
            SyncLock mPorts
                Return mPorts.Keys.OrderBy(Function(name) name.Length).ThenBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList()
            End SyncLock
        End Function

        Friend Shared Function Find(PortName As String) As Port
            SyncLock mPorts
                Dim port As Port = Nothing
                If PortName IsNot Nothing Then mPorts.TryGetValue(PortName, port)
                Return port
            End SyncLock
        End Function

    End Class

End Namespace
