' Stand-in support for the devices on serial ports of the maker's libraries (not served by any
' registry): each <Device Type="..." Port="COMn" .../> of Engine.xml becomes a simulated device
' attached to that port of the simulated serial ports (VelmeRel.PortIO.SimulatedPorts), so the
' port exists for SerialIO and the device classes of the stand-ins find their device on it.
Imports VelmeRel.PortIO

Namespace VelmeRel.Engine

    Public Class SimulatedDevice
        Implements ISimulatedSerialDevice

        Private ReadOnly mSettings As StationSettings.DeviceSettings

        Public Sub New(Settings As StationSettings.DeviceSettings)
            mSettings = Settings
        End Sub

        Public ReadOnly Property Type As String
            Get
                Return mSettings.Type
            End Get
        End Property

        Public ReadOnly Property Port As String
            Get
                Return mSettings.Attribute("Port")
            End Get
        End Property

        ''' <summary>A setting of the device (an attribute of its Device element).</summary>
        Public Function Setting(Name As String, Optional DefaultValue As String = "") As String
            Return mSettings.Attribute(Name, DefaultValue)
        End Function

        ''' <summary>State that the device classes keep on the device (positions, registers ...).</summary>
        Public ReadOnly Property State As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>These devices are driven in process by their classes, not by text over the port.</summary>
        Public Function Respond(Line As String) As String Implements ISimulatedSerialDevice.Respond
            Return Nothing
        End Function

        ''' <summary>Attaches the station's devices that name a port.</summary>
        Friend Shared Sub AttachAll(Settings As StationSettings)
            SyncLock mAll
                For Each d As StationSettings.DeviceSettings In Settings.Devices
                    Dim device As New SimulatedDevice(d)
                    mAll.Add(device)
                    If Not String.IsNullOrWhiteSpace(device.Port) Then SimulatedPorts.Attach(device.Port, device)
                Next
            End SyncLock
        End Sub

        Private Shared ReadOnly mAll As New List(Of SimulatedDevice)

        ''' <summary>The simulated device of Type on Port, or Nothing when the port holds another device or none.</summary>
        Public Shared Function OnPort(Port As String, Type As String) As SimulatedDevice
            AnalysisEngine.singleton()
            Dim device As SimulatedDevice = TryCast(SimulatedPorts.Device(Port), SimulatedDevice)
            If device Is Nothing OrElse Not String.Equals(device.Type, Type, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return device
        End Function

        ''' <summary>The station's simulated devices of Type (with or without a port).</summary>
        Public Shared Function OfType(Type As String) As List(Of SimulatedDevice)
            AnalysisEngine.singleton()
            SyncLock mAll
                Return mAll.Where(Function(d) String.Equals(d.Type, Type, StringComparison.OrdinalIgnoreCase)).ToList()
            End SyncLock
        End Function

    End Class

End Namespace
