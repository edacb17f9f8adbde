' Wraps a single-axis rotary device reached over a serial port and offers homing, relative and
' absolute moves in degrees, position, travel limits, knob enable and saved state. The shared
' ConnectedDevices scan probes serial ports and returns plain descriptions of what answered. An
' instance is bound to one port and, optionally, one serial number. Init must succeed before any
' other member, because it opens the connection and picks the device and axis that later calls
' use. Each device call after Init is serialized through one Mutex, while Init and ShutDown run
' outside it. ShutDown closes the connection so that Init can run again.
Imports System.Threading
Imports VelmeRel.PortIO
Imports Mimelia.Motion
Imports Mimelia.Motion.Ascii
Public Class MimeliaRS
    Private mComPort As String
    Private mSerialNumber As Long
    Private mInitialized As Boolean
    ''' <summary>
    ''' Opened by Init and closed by ShutDown. Every Init failure after the open also closes it, so
    ''' a failed Init leaves no port held.
    ''' </summary>
    Private mMimeliaConnection As Connection
    Private mDevice As Device
    Private mAxis As Axis
    ''' <summary>
    ''' Serializes device traffic across threads. Each guarded member releases it in Finally,
    ''' because a Mutex is owned by the thread that acquired it and an unreleased one would block
    ''' every other caller.
    ''' </summary>
    Private mMutex As Mutex

    ''' <summary>
    ''' Probes each usable port by opening a connection, detecting devices and closing again, and
    ''' returns one entry per device found. Ports that fail to open or whose detection throws are
    ''' skipped silently, so an empty list can mean no ports exist or nothing answered.
    ''' </summary>
    Public Shared Function ConnectedDevices() As List(Of ConnectedMimeliaMotionDevice)
        Dim rv As New List(Of ConnectedMimeliaMotionDevice)
        Dim comports As List(Of String) = SerialIO.InstalledComPorts()
        If comports.Count = 0 Then Return rv

        Dim Connector As Connection
        For Each comport As String In comports
            Select Case comport
                Case "COM1", "COM2", "COM3", "COM4" 'Do not try these ports.  Happens on motherboard with onboard serial port.  Time wasted and if open, creates locked out COM port.  Just don't try them!!!
                Case Else

                    ' Ports already held by another process are not opened, so a port in use
                    ' elsewhere is left undisturbed.
                    If Not SerialIO.ComPortAvailable(comport) Then Continue For
                    Dim Devices() As Device
                    Connector = Nothing
                    Try
                        Connector = Connection.OpenSerialPort(comport, 115200)
                        Devices = Connector.DetectDevices()
                    Catch ex As Exception
                        ' Closing here keeps a failed detection from leaving the port open and
                        ' unusable for later opens.
                        If Connector IsNot Nothing Then Connector.Close()
                        Continue For
                    End Try

                    For Each dev As Device In Devices
                        rv.Add(New ConnectedMimeliaMotionDevice(comport, dev.SerialNumber, dev.Name, dev.FirmwareVersion))
                    Next
                    Connector.Close()
            End Select
        Next
        Return rv
    End Function

    ''' <summary>
    ''' A serial number of 0 makes Init take whichever device is detected first on the port.
    ''' </summary>
    Public Sub New(ByVal ComPort As String)
        Me.New(ComPort, 0)
    End Sub

    Public Sub New(ByVal ComPort As String, ByVal SerialNumber As Long)
        MyBase.New()
        Me.mComPort = ComPort
        Me.mSerialNumber = SerialNumber
        mMutex = New Mutex()
    End Sub

    ''' <summary>
    ''' Returns at once if already initialized. Otherwise it checks the port, opens it, detects
    ''' devices, selects one by serial number (any value above zero) or takes the first, enforces
    ''' the exact firmware version and binds axis 1. Each error after the open closes the connection
    ''' first, so mInitialized stays False and Init may be retried.
    ''' </summary>
    Public Sub Init()
        If mInitialized Then Return
        If Not SerialIO.ComPortExists(mComPort) Then Throw New SerialIO.Exceptions.PortDoesNotExist(mComPort, "")
        If Not SerialIO.ComPortAvailable(mComPort) Then Throw New SerialIO.Exceptions.PortNotAvailable(mComPort, "")
        mMimeliaConnection = Connection.OpenSerialPort(mComPort, 115200)
        Dim Devices() As Device = Nothing
        Try
            Devices = mMimeliaConnection.DetectDevices()
        Catch
            mMimeliaConnection.Close()
            Throw
        End Try
        If Devices.Count = 0 Then
            mMimeliaConnection.Close()
            Throw New Exception("There are no MimeliaRS devices present on " & mComPort & ".")
        End If

        ' For example, serial number 12345 with detected devices 111 and 12345 selects the second
        ' one. With no match, FirstOrDefault gives Nothing and the check below throws.
        If mSerialNumber > 0 Then
            Try
                mDevice = Devices.Where(Function(x As Device) x.SerialNumber = mSerialNumber).FirstOrDefault()
            Catch ex As Exception
                mMimeliaConnection.Close()
                Throw New Exception("Unable to connect to MimeliaRS device on " & mComPort & " with Serial Number " & mSerialNumber)
            End Try

            If mDevice Is Nothing Then
                mMimeliaConnection.Close()
                Throw New Exception("Unable to connect to MimeliaRS device on " & mComPort & " with Serial Number " & mSerialNumber)
            End If
        Else
            mDevice = Devices(0)
        End If

        Dim FirmVersion As FirmwareVersion = mDevice.FirmwareVersion
        ' All three parts must match exactly, so 7.39.16070 or 7.40.16071 is rejected.
        If FirmVersion.Major <> 7 OrElse FirmVersion.Minor <> 39 OrElse Not FirmVersion.Build = 16071 Then
            mMimeliaConnection.Close()
            Throw New Exception("Unsupported Mimelia " & mDevice.Name & " device firmware version: " & FirmVersion.Major & "." & FirmVersion.Minor & "." & FirmVersion.Build & vbLf & "The device must be configured with firmware version 7.39.16071")
        End If

        ' Every motion, position, limit and knob member goes through this axis, so each of them
        ' needs a successful Init beforehand.
        mAxis = mDevice.GetAxis(1)
        mInitialized = True
    End Sub

    ''' <summary>
    ''' Each guarded member follows the same pattern: wait for the mutex, make one library call,
    ''' then release in Finally so that an exception from the device does not leave the lock held.
    ''' </summary>
    Public Sub Home()
        mMutex.WaitOne()
        Try
            mAxis.Home()
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Moves by Angle degrees from the current position, so 90 at a position of 30 aims for 120.
    ''' </summary>
    Public Sub RotateAxisRelative(ByVal Angle As Single)
        mMutex.WaitOne()
        Try
            mAxis.MoveRelative(Angle, Units.Angle_Degrees)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Moves to Angle degrees on the axis's own scale, regardless of the current position.
    ''' </summary>
    Public Sub RotateAxisAbsolute(ByVal Angle As Single)
        mMutex.WaitOne()
        Try
            mAxis.MoveAbsolute(Angle, Units.Angle_Degrees)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    Public ReadOnly Property Angle As Single
        Get
            mMutex.WaitOne()
            Try
                Return mAxis.GetPosition(Units.Angle_Degrees)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    Public Property MaximumAngle() As Single
        Get
            mMutex.WaitOne()
            Try
                Return mAxis.Settings.Get("limit.max", Units.Angle_Degrees)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
        Set(Value As Single)
            ' Accepts 0 through 359 inclusive, so 359.5 or 360 is refused before the device is
            ' touched. The setter does not compare the value against MinimumAngle.
            If Value < 0 Then Throw New Exception("MaximumAngle cannot be less than zero.")
            If Value > 359 Then Throw New Exception("MaximumAngle cannot be greater than 359.")
            mMutex.WaitOne()
            Try
                mAxis.Settings.Set("limit.max", Value, Units.Angle_Degrees)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    Public Property MinimumAngle() As Single
        Get
            mMutex.WaitOne()
            Try
                Return mAxis.Settings.Get("limit.min", Units.Angle_Degrees)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
        Set(Value As Single)
            ' Uses the same 0 to 359 range as MaximumAngle, with no check that the minimum stays
            ' below the maximum.
            If Value < 0 Then Throw New Exception("MinimumAngle cannot be less than zero.")
            If Value > 359 Then Throw New Exception("MinimumAngle cannot be greater than 359.")
            mMutex.WaitOne()
            Try
                mAxis.Settings.Set("limit.min", Value, Units.Angle_Degrees)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    '' <summary>
    '' Indicates whether the device has had its home position set. If not, the device will revert to factory-defaults when power cycled.
    '' </summary>
    Public ReadOnly Property IsHomed As Boolean
        Get
            mMutex.WaitOne()
            Try
                Return mAxis.IsHomed()
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    Public Property KnobEnabled As Boolean
        Get
            mMutex.WaitOne()
            Try
                ' The stored setting is converted to Integer, and then 0 maps to False while any
                ' other value maps to True.
                Return Convert.ToBoolean(CInt(mAxis.Settings.Get("knob.enable")))
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
        Set(Value As Boolean)
            mMutex.WaitOne()
            Try
                ' True is written as 1 and False as 0.
                mAxis.Settings.Set("knob.enable", Convert.ToInt32(Value))
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    '' <summary>
    '' Gets or sets the device state as a Base64 string. Do not attempt to modify the state. The state should only be loaded on a device that has an identical peripheral ID and firmware version.
    '' </summary>
    Public Property DeviceState As String
        Get
            mMutex.WaitOne()
            Try
                Return mDevice.GetState()
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
        Set(Value As String)
            ' Empty or whitespace-only text is refused before the mutex is taken.
            If String.IsNullOrWhiteSpace(Value) Then Throw New Exception("DeviceState cannot be null.")
            mMutex.WaitOne()
            Try
                mDevice.SetState(Value)
            Catch ex As Exception
                Throw New Exception("There was an error setting the DeviceState.")
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    Public Sub ShutDown()
        ' Does nothing when not initialized. Clearing the flag lets a later Init reopen the port,
        ' while mDevice and mAxis keep the old objects until Init replaces them.
        If mInitialized Then mMimeliaConnection.Close() : mInitialized = False
    End Sub

    ''' <summary>
    ''' Holds an unchanging description of one detected device, with Model taken from the device's
    ''' name. It keeps no connection, so it can outlive the port scan that produced it.
    ''' </summary>
    Public Class ConnectedMimeliaMotionDevice
        Private mComPort As String
        Private mSerialNumber As Long
        Private mModel As String
        Private mFirmwareVersion As FirmwareVersion

        Public ReadOnly Property ComPort As String
            Get
                Return mComPort
            End Get
        End Property

        Public ReadOnly Property SerialNumber As Long
            Get
                Return mSerialNumber
            End Get
        End Property

        Public ReadOnly Property Model As String
            Get
                Return mModel
            End Get
        End Property

        Public ReadOnly Property FirmwareVersion As FirmwareVersion
            Get
                Return mFirmwareVersion
            End Get
        End Property

        Public Sub New(ByVal ComPort As String, ByVal SerialNumber As Long, ByVal Model As String, ByVal FirmwareVersion As FirmwareVersion)
            MyBase.New()
            mComPort = ComPort
            mSerialNumber = SerialNumber
            mModel = Model
            mFirmwareVersion = FirmwareVersion
        End Sub

    End Class

End Class
