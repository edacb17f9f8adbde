' Stand-in for the maker's VelmeRel.PortIO serial library (not served by any registry): serial ports
' are the simulated ones of SimulatedPorts, whose devices answer each transmitted line in process.
Namespace VelmeRel.PortIO

    Partial Public Class SerialIO

        Public Enum BaudRateValue
            br75_bps
            br110_bps
            br134_bps
            br150_bps
            br300_bps
            br600_bps
            br1200_bps
            br1800_bps
            br2400_bps
            br4800_bps
            br7200_bps
            br9600_bps
            br14400_bps
            br19200_bps
            br38400_bps
            br57600_bps
            br115200_bps
            br128000_bps
            br256000_bps
        End Enum

        Public Enum DataBitsValue
            _5 = 5
            _6 = 6
            _7 = 7
            _8 = 8
        End Enum

        Public Structure PortSettings
            Public BaudRate As BaudRateValue
            Public DataBits As DataBitsValue
            Public FlowControl As IO.Ports.Handshake
            Public Parity As IO.Ports.Parity
            Public StopBits As IO.Ports.StopBits
            Public EnableDTR As Boolean
            Public EnableRTS As Boolean
        End Structure

        Private ReadOnly mPortName As String
        Private ReadOnly mSettings As PortSettings
        Private mPort As SimulatedPorts.Port
        ' Text transmitted that is not yet a whole line, and replies not yet received.
        Private ReadOnly mTransmitted As New Text.StringBuilder
        Private ReadOnly mReceived As New Text.StringBuilder

        ''' <summary>The installed ports: those of SimulatedPorts, in name order.</summary>
        Public Shared Function InstalledComPorts() As List(Of String)
            Return SimulatedPorts.Names()
        End Function

        Public Shared Function ComPortExists(PortName As String) As Boolean
            Return SimulatedPorts.Find(PortName) IsNot Nothing
        End Function

        ''' <summary>True when the port exists and no SerialIO holds it open.</summary>
        Public Shared Function ComPortAvailable(PortName As String) As Boolean
            Dim port As SimulatedPorts.Port = SimulatedPorts.Find(PortName)
            Return port IsNot Nothing AndAlso Not port.IsOpen
        End Function

        Public Sub New(PortName As String, Settings As PortSettings)
            mPortName = PortName
            mSettings = Settings
        End Sub

        ''' <summary>Opens the port; a port held by another SerialIO is not available.</summary>
        Public Sub Init()
            Dim port As SimulatedPorts.Port = SimulatedPorts.Find(mPortName)
            If port Is Nothing Then Throw New Exceptions.PortDoesNotExist(mPortName)
            SyncLock port
                If port.IsOpen Then Throw New Exceptions.PortNotAvailable(mPortName)
                port.IsOpen = True
            End SyncLock
            mPort = port
            mTransmitted.Clear()
            mReceived.Clear()
        End Sub

        ''' <summary>
        ''' Sends Data. Each whole line (ended by CR or LF) goes to the attached device, whose reply
        ''' waits to be received. A device set to another baud rate gets garbled bytes and never answers.
        ''' </summary>
        Public Sub Transmit(Data As String, TimeoutInMilliseconds As Integer)
            If mPort Is Nothing Then Throw New InvalidOperationException("Port " & mPortName & " is not open.")
            mTransmitted.Append(Data)
            Dim text As String = mTransmitted.ToString()
            Dim lineEnd As Integer = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            While lineEnd >= 0
                Dim line As String = text.Substring(0, lineEnd)
                text = text.Substring(lineEnd + 1)
                Dim device As ISimulatedSerialDevice = mPort.Device
                If line.Length > 0 AndAlso device IsNot Nothing AndAlso mPort.BaudRate = BitsPerSecond(mSettings.BaudRate) Then
                    SyncLock device
                        mReceived.Append(device.Respond(line))
                    End SyncLock
                End If
                lineEnd = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            End While
            mTransmitted.Clear().Append(text)
        End Sub

        ''' <summary>
        ''' Returns the received text up to and including TerminationCharacter. Nothing received within
        ''' the timeout throws NoBytesReceived; text without the terminator throws
        ''' ExpectedCharacterNeverReceived.
        ''' </summary>
        Public Function Receive(TerminationCharacter As Char, TimeoutInMilliseconds As Integer) As String
            If mPort Is Nothing Then Throw New InvalidOperationException("Port " & mPortName & " is not open.")
            ' The simulated devices answer while the line is transmitted, so nothing more arrives later.
            Dim index As Integer = mReceived.ToString().IndexOf(TerminationCharacter)
            If index < 0 Then
                Threading.Thread.Sleep(TimeoutInMilliseconds)
                If mReceived.Length = 0 Then Throw New Exceptions.NoBytesReceived(mPortName)
                Throw New Exceptions.ExpectedCharacterNeverReceived(mPortName, TerminationCharacter)
            End If
            Dim result As String = mReceived.ToString(0, index + 1)
            mReceived.Remove(0, index + 1)
            Return result
        End Function

        Public Sub ShutDown()
            If mPort Is Nothing Then Return
            SyncLock mPort
                mPort.IsOpen = False
            End SyncLock
            mPort = Nothing
        End Sub

        ''' <summary>The bits per second a BaudRateValue names, e.g. 115200 for br115200_bps.</summary>
        Public Shared Function BitsPerSecond(BaudRate As BaudRateValue) As Integer
            Dim name As String = BaudRate.ToString()
            Return Integer.Parse(name.Substring(2, name.Length - 6))
        End Function

        Public Class Exceptions

            Public Class PortDoesNotExist
                Inherits Exception
                Public Sub New(PortName As String, Optional Details As String = "")
                    MyBase.New("Serial port " & PortName & " does not exist." & If(String.IsNullOrEmpty(Details), "", " " & Details))
                End Sub
            End Class

            Public Class PortNotAvailable
                Inherits Exception
                Public Sub New(PortName As String, Optional Details As String = "")
                    MyBase.New("Serial port " & PortName & " is in use." & If(String.IsNullOrEmpty(Details), "", " " & Details))
                End Sub
            End Class

            Public Class NoBytesReceived
                Inherits Exception
                Public Sub New(PortName As String)
                    MyBase.New("No bytes were received on " & PortName & ".")
                End Sub
            End Class

            Public Class ExpectedCharacterNeverReceived
                Inherits Exception
                Public Sub New(PortName As String, Expected As Char)
                    MyBase.New("The data received on " & PortName & " never included character " & AscW(Expected) & ".")
                End Sub
            End Class

        End Class

    End Class

End Namespace
