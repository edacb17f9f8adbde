' Stand-in for the maker's Watlow Series F4 temperature controller driver
' (VelmeRel.TemperatureControllers.WatlowSeriesF4, not served by any registry): it talks to the
' simulated Watlow F4 attached to its port (Engine.xml <Device Type="WatlowSeriesF4" Port="COM3"
' Model="5270"/>), which answers its model number.
Imports VelmeRel.PortIO

Namespace VelmeRel.TemperatureControllers

    Public Class WatlowSeriesF4

        Public Enum BaudRateValue
            B9600 = 9600
            B19200 = 19200
            B38400 = 38400
        End Enum

        Private ReadOnly mPort As String
        Private ReadOnly mBaudRate As BaudRateValue
        Private ReadOnly mAddress As Integer
        Private mDevice As VelmeRel.Engine.SimulatedDevice

        Public Sub New(Port As String, BaudRate As BaudRateValue, Address As Integer)
            mPort = Port
            mBaudRate = BaudRate
            mAddress = Address
        End Sub

        ''' <summary>Opens the port; fails when the port does not exist or holds no Watlow F4.</summary>
        Public Sub Init()
            If Not SerialIO.ComPortExists(mPort) Then Throw New SerialIO.Exceptions.PortDoesNotExist(mPort, "The Watlow Series F4 temperature controller port does not exist.")
            mDevice = VelmeRel.Engine.SimulatedDevice.OnPort(mPort, "WatlowSeriesF4")
        End Sub

        ''' <summary>The controller's model number (register 0).</summary>
        Public Function ReadModel() As Integer
            If mDevice Is Nothing Then Throw New InvalidOperationException("The Watlow Series F4 on " & mPort & " does not answer.")
            Return Integer.Parse(mDevice.Setting("Model", "5270"))
        End Function

        Public Sub ShutDown()
            mDevice = Nothing
        End Sub

    End Class

End Namespace
