' Drives a serial-connected multi-axis motion controller through a small set of text commands, and
' converts between motor steps and lengths. A caller constructs it with a port and baud rate, then
' calls Init to open the port, confirm the axis count and stage type, and cache each axis's step
' limit. The caller then issues motion, query and setting calls, and finally calls ShutDown. Each
' device call takes mMutex and goes through the five-argument GetResponseOf, which formats one
' slash-prefixed line, transmits it, reads one reply line ending in a line feed, logs it and
' parses it into a MimeliaCommandResponse. Public members then convert that reply's data text to
' the type they return, or throw when a setting is rejected.
Imports System.Threading
Imports VelmeRel.PortIO
Imports System.Text.RegularExpressions
Imports VelmeRel.Timing
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports VelmeRel.Algorithms

Public Class MimeliaXMCC
    'This class' primary function is to simplify the Mimelia XMCC hardware by limiting the number of supported commands.
    'Various device settings must be set up appropriately while configuring the XMCC unit using Mimelia's Console application.

    'Class Properties
    Private mComPort As String
    Private mSerialNumber As Long
    ''' <summary>
    ''' Guards Init and ShutDown. Init does nothing while this is True and ShutDown does nothing
    ''' while it is False, so each runs its body once per open port.
    ''' </summary>
    Private mInitialized As Boolean = False
    ''' <summary>
    ''' Appended to every transmitted line; replies are instead read up to the line feed alone.
    ''' </summary>
    Private Const CommandDelimiter As String = vbCrLf
    Private mTimeoutInMilliseconds As Integer = 2000
    Private mPortSettings As SerialIO.PortSettings
    Private mSerialIO As SerialIO
    Private mAddress As Byte
    Private mSamplePeriod As Integer
    ''' <summary>
    ''' The public members hold this around each GetResponseOf call, so only one request and its
    ''' reply are on the port at a time. GetResponseOf and SendSetting take no lock themselves and
    ''' must be called with it held.
    ''' </summary>
    Private mMutex As Mutex
    ''' <summary>
    ''' Created in Init and waited on before every transmission; until Init has created it, any
    ''' device call fails on a Nothing reference.
    ''' </summary>
    Private myLineDelay As StopwatchTimer
    ''' <summary>
    ''' Zero until SystemAxisCount reads it from the device. GetResponseOf rejects any axis number
    ''' above it, so it must be set before per-axis commands are sent.
    ''' </summary>
    Private mAxisCount As Integer
    ''' <summary>
    ''' Per-axis step limits from LimitMax, with a placeholder at index 0 so axis n sits at index n.
    ''' </summary>
    Private mMaxStepPosition As List(Of Integer)
    ''' <summary>
    ''' Per-axis travel lengths, padded at index 0 in the same way as mMaxStepPosition.
    ''' </summary>
    Private mMaxPosition As List(Of Single_w_length)
    ''' <summary>
    ''' Derived in Init from axis 1 and 0 until Init succeeds, so the conversion methods below need
    ''' Init first.
    ''' </summary>
    Private mMotorStepsPerMil As Integer

    'Convenience methods to obtain measurements in the base distance and speed units
    Function Distance(MotorSteps As Integer) As Single_w_length
        ' Uses floating division, then tags the result as mils: with 508 steps per mil, 5080 steps
        ' gives 10 mil.
        Return New Single_w_length(MotorSteps / mMotorStepsPerMil, units.length.mil())
    End Function

    ''' <summary>
    ''' Converts the length to mils, multiplies by steps per mil and narrows to Integer with
    ''' rounding: 2.5 mil at 508 steps per mil gives 1270.
    ''' </summary>
    Function MotorCounts(Distance As Single_w_length) As Integer
        If Distance.unit.is_none Then
            Throw New Exception("Distance UNIT cannot be 'None'.")
        End If

        Return mMotorStepsPerMil * Distance.val_as(units.length.mil())
    End Function

    ''' <summary>
    ''' Expresses one step's length in the caller's own unit, so dividing the value by it gives a
    ''' step count per second, which is then scaled by 1.6384 and rounded to Integer. At 508 steps
    ''' per mil, 10 mil/s is 5080 steps, times 1.6384 is 8323.072, returned as 8323.
    ''' </summary>
    Function MotorSpeed(DistancePerSecond As Single_w_length) As Integer
        If DistancePerSecond.unit.is_none Then
            Throw New Exception("DistancePerSecond UNIT cannot be 'None'.")
        End If

        Dim DistancePerStep As Single = New Single_w_length(1 / Me.mMotorStepsPerMil, units.length.mil()).val_as(DistancePerSecond.unit)
        Return DistancePerSecond.val / DistancePerStep * 1.6384
    End Function

    ''' <summary>
    ''' Uses the same step conversion as MotorSpeed, then scales by 1.6384 and divides by 10000. At
    ''' 508 steps per mil, a value of 1000 in mils becomes 508000 steps, times 1.6384 is 832307.2,
    ''' divided by 10000 is 83.23, returned as 83.
    ''' </summary>
    Function MotorAcceleration(DistancePerSecondSquared As Single_w_length) As Integer
        If DistancePerSecondSquared.unit.is_none Then
            Throw New Exception("DistancePerSecondSquared UNIT cannot be 'None'.")
        End If

        Dim DistancePerStep As Single = New Single_w_length(1 / Me.mMotorStepsPerMil, units.length.mil()).val_as(DistancePerSecondSquared.unit)
        Return DistancePerSecondSquared.val / DistancePerStep * 1.6384 / 10000
    End Function

    ReadOnly Property MotorStepsPerMil As Integer
        Get
            Return mMotorStepsPerMil
        End Get
    End Property

    ''' <summary>
    ''' Member names match the two-letter reply flag text exactly. The parser compares the text
    ''' against each member's ToString before Enum.Parse, so renaming a member breaks parsing.
    ''' </summary>
    Enum ReplyFlagValue
        OK
        RJ
    End Enum

    ''' <summary>
    ''' Member names match the four-character status field text and are checked the same way as
    ''' ReplyFlagValue.
    ''' </summary>
    Enum StatusValue
        IDLE
        BUSY
    End Enum

    ''' <summary>
    ''' These numeric values are what SystemAccess writes into its command and reads back.
    ''' </summary>
    Enum SystemAccessValue
        Normal = 1
        Advanced = 2
    End Enum

    ''' <summary>
    ''' Renaming a member breaks the constructor's lookup of the matching SerialIO rate.
    ''' </summary>
    Enum BaudRateValue
        _9600
        _19200
        _38400
        _57600
        _115200
    End Enum

    ''' <summary>
    ''' Init compares each value with an axis's peripheral id, and each name minus its leading
    ''' underscore, such as 50mm, becomes that axis's travel length.
    ''' </summary>
    Enum StageLengthValue
        _50mm = 70735 'LSM050A-T3
        _100mm = 70770 'LSM100A-T3
    End Enum

#Region " COM Port Communications "
    ''' <summary>
    ''' Uses 115200 baud when no rate is given.
    ''' </summary>
    Public Sub New(ByVal ComPort As String)
        Me.New(ComPort, BaudRateValue._115200)
    End Sub

    ''' <summary>
    ''' Only records the port name and settings: 8 data bits, no parity, one stop bit, and no
    ''' handshaking, DTR or RTS. Nothing is opened until Init.
    ''' </summary>
    Public Sub New(ByVal ComPort As String, ByVal BaudRate As BaudRateValue)
        mComPort = ComPort
        mMutex = New Mutex
        ' The baud rate is mapped by member name: _115200 becomes SerialIO's br115200_bps.
        mPortSettings.BaudRate = [Enum].Parse(GetType(SerialIO.BaudRateValue), "br" & BaudRate.ToString.TrimStart("_"c) & "_bps")
        mPortSettings.DataBits = SerialIO.DataBitsValue._8
        mPortSettings.FlowControl = IO.Ports.Handshake.None
        mPortSettings.Parity = IO.Ports.Parity.None
        mPortSettings.StopBits = IO.Ports.StopBits.One
        mPortSettings.EnableDTR = False
        mPortSettings.EnableRTS = False
    End Sub

    ''' <summary>
    ''' Opens and verifies the connection once; calls made while already initialized do nothing.
    ''' AxisCount must be 1 to 4, the port must exist and be free, the device's axis count must
    ''' equal AxisCount, and every axis must report StageLength's id. Any failure after the port
    ''' opens closes it and rethrows with mInitialized still False.
    ''' </summary>
    Public Sub Init(ByVal AxisCount As Integer, ByVal StageLength As StageLengthValue)
        If mInitialized = False Then
            If AxisCount < 1 Or AxisCount > 4 Then
                Throw New Exception("Invalid AxisCount: " & AxisCount & " (Allowable range is 1-4)")
            End If

            If SerialIO.ComPortExists(mComPort) = False Then Throw New SerialIO.Exceptions.PortDoesNotExist(mComPort)
            If SerialIO.ComPortAvailable(mComPort) = False Then Throw New SerialIO.Exceptions.PortNotAvailable(mComPort)

            mSerialIO = New SerialIO(mComPort, mPortSettings)
            mSerialIO.Init()

            Try
            ' The timer must exist before the first GetResponseOf call below.
            myLineDelay = New StopwatchTimer

            Try
                ' Read before any per-axis query, because GetResponseOf checks axis numbers
                ' against mAxisCount.
                mAxisCount = SystemAxisCount
            Catch ex As Exception
                Throw New Exception("Cannot communicate with the device on " & mComPort)
            End Try

            If mAxisCount <> AxisCount Then
                Throw New Exception("Device configuration (" & mAxisCount & "-axis) does not match the expected axis count (" & AxisCount & "-axis).")
            End If

            'We need to store the MaxStepPosition values. We do this at initialization and read from the stored values.
            mMaxStepPosition = New List(Of Integer)
            ' Placeholder so the list is indexed by axis number.
            mMaxStepPosition.Add(0)

            mMaxPosition = New List(Of Single_w_length)
            mMaxPosition.Add(Nothing)

            Dim PeripheralId As Integer
            Dim MaxPosition As String

            For i As Integer = 1 To mAxisCount
                ' Uses the Default property, which queries axis i on device 1.
                PeripheralId = Me.PeripheralId(i)

                ' An id outside StageLengthValue is rejected before its name is used.
                If [Enum].IsDefined(GetType(StageLengthValue), PeripheralId) = False Then
                    Throw New Exception("Unsupported PeripheralId: " & PeripheralId)
                End If

                ' Drops the leading underscore of the member name, so the value of _50mm yields
                ' the text 50mm.
                MaxPosition = CType(PeripheralId, StageLengthValue).ToString.Remove(0, 1)

                ' Every connected axis must match the requested stage; the first mismatch throws
                ' and names the axis.
                If PeripheralId <> StageLength Then
                    Throw New Exception("Incorrect stage (" & MaxPosition & ", Peripheral Id " & PeripheralId & ") connected to Mimelia Axis " & i.ToString)
                End If
                ' Hands text such as 50mm to the Single_w_length string constructor.
                mMaxPosition.Add(New Single_w_length(MaxPosition))

                ' During this loop the cache holds only indices 0 to i-1, so LimitMax(i) misses
                ' the cache and queries the device.
                mMaxStepPosition.Add(LimitMax(i))
            Next

            'MaxPosition should be the same for all axes, so we only need to check the first
            mMotorStepsPerMil = mMaxStepPosition(1) / mMaxPosition(1).val_as(units.length.mil())

            ' Set only after every axis passed its checks and steps per mil was computed from axis
            ' 1 as its step limit over its length in mils. For example, 1000000 steps over 50mm
            ' (about 1968.5 mil) gives 508.
            mInitialized = True
            Catch
                ' Closes the port opened above and clears it so a later Init can open it again;
                ' Throw keeps the original exception.
                mSerialIO.ShutDown()
                mSerialIO = Nothing
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Plain read-only holder for a port name, serial number and model text, all fixed by the
    ''' constructor.
    ''' </summary>
    Public Class ConnectedMimeliaMotionDevice
        Private mComPort As String
        Private mSerialNumber As Long
        Private mModel As String

        Public Sub New(ByVal ComPort As String, ByVal SerialNumber As Long, ByVal Model As String)
            mComPort = ComPort
            mSerialNumber = SerialNumber
            mModel = Model
        End Sub

        Public ReadOnly Property ComPort() As String
            Get
                Return (mComPort)
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As Long
            Get
                Return (mSerialNumber)
            End Get
        End Property

        Public ReadOnly Property Model As String
            Get
                Return mModel
            End Get
        End Property
    End Class
#End Region

#Region "Basic Motion Commands"
    Public Sub Home()
        ' IsSynced is only asked when there are at least two axes. When axes are
        ' locked, the home goes through lockstep group 1; otherwise it is sent to every axis of
        ' device 1.
        If mAxisCount > 1 AndAlso IsSynced() Then
            ' The lock is taken only after IsSynced has released its own. This sends "/ 1  0
            ' lockstep 1 home" plus CR LF and returns once the reply line is parsed.
            mMutex.WaitOne()
            Try
                'Home just one axis and wait for the command to complete before returning
                GetResponseOf(1, 0, 1, "home")
            Finally
                mMutex.ReleaseMutex()
            End Try
        Else
            mMutex.WaitOne()
            Try
                ' Sends "/ 1  0 home", addressing device 1 with axis 0 rather than a single axis.
                GetResponseOf(1, 0, "home")
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If
    End Sub

#End Region

#Region "Device Information"
    ''' <summary>
    ''' Default property, so obj(n) reads axis n's peripheral id. The reply data text is converted
    ''' to Integer, and GetResponseOf rejects an AxisNumber above the axis count.
    ''' </summary>
    Default ReadOnly Property PeripheralId(ByVal AxisNumber As Integer) As Integer
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get peripheral.id")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
    End Property

    ''' <summary>
    ''' Queries one device address with axis 0; GetResponseOf rejects addresses above 99.
    ''' </summary>
    ReadOnly Property DeviceId(ByVal DeviceAddress As Integer) As Integer
        Get
            If DeviceAddress < 1 Then
                Throw New Exception("DeviceAddress cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(DeviceAddress, "get device.id")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
    End Property

    ''' <summary>
    ''' Reads the count from the device only while mAxisCount is 0, then stores it. The command
    ''' carries no address or axis, so it passes GetResponseOf's axis check before the count is
    ''' known.
    ''' </summary>
    ReadOnly Property SystemAxisCount As Integer
        Get
            If mAxisCount > 0 Then
                Return mAxisCount
            Else
                mMutex.WaitOne()
                Dim DeviceResponse As MimeliaCommandResponse

                Try
                    DeviceResponse = GetResponseOf("get system.axiscount")
                Finally
                    mMutex.ReleaseMutex()
                End Try

                mAxisCount = DeviceResponse.CommandResponse
                Return mAxisCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached limit when the cache already has an entry at this index, as it does after
    ''' Init; otherwise asks device 1 for that axis's limit.max.
    ''' </summary>
    ReadOnly Property LimitMax(ByVal AxisNumber As Integer) As Integer
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            If Not mMaxStepPosition Is Nothing AndAlso mMaxStepPosition.Count > AxisNumber Then
                Return mMaxStepPosition(AxisNumber)
            Else
                mMutex.WaitOne()
                Dim DeviceResponse As MimeliaCommandResponse

                Try
                    DeviceResponse = GetResponseOf(1, AxisNumber, "get limit.max")
                Finally
                    mMutex.ReleaseMutex()
                End Try

                Return DeviceResponse.CommandResponse
            End If
        End Get
    End Property

    ''' <summary>
    ''' Served only from the cache built by Init, so it throws before Init or for an axis beyond the
    ''' count.
    ''' </summary>
    ReadOnly Property MaxPosition(ByVal AxisNumber As Integer) As Single_w_length
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            If mMaxPosition Is Nothing OrElse mMaxPosition.Count <= AxisNumber Then
                Throw New Exception("MaxPosition not defined for Axis " & AxisNumber)
            End If

            Return mMaxPosition(AxisNumber)
        End Get
    End Property
#End Region

#Region "Movement Commands"
    ''' <summary>
    ''' Sends "get pos" with no address, splits the reply data on single spaces and converts each
    ''' piece with CInt, so "1000 -250" gives a two-item list. Unlike the padded caches, index 0
    ''' here holds the first value in the reply.
    ''' </summary>
    Public ReadOnly Property GetPos() As List(Of Integer)
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf("get pos")
            Finally
                mMutex.ReleaseMutex()
            End Try


            Dim StringList As List(Of String) = DeviceResponse.CommandResponse.Split(CChar(" ")).ToList

            Dim positions As List(Of Integer) = StringList.ConvertAll(Of Integer)(
                Function(input As String) As Integer
                    Return CInt(input)
                End Function
            )

            Return positions
        End Get
    End Property

    ''' <summary>
    ''' Asks device 1 for one axis's position and converts the reply data to Integer.
    ''' </summary>
    ReadOnly Property GetPos(ByVal AxisNumber As Integer) As Integer
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get pos")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
    End Property

    ''' <summary>
    ''' Passing 0 as MaxSpeed leaves the speed out of the command.
    ''' </summary>
    Public Sub MoveAbs(ByVal Position As Integer)
        MoveAbs(Position, 0)
    End Sub

    ''' <summary>
    ''' Appends MaxSpeed only when it is positive, so 5000 and 20000 give "move abs 5000 20000". The
    ''' command goes to axis 0 of device 1 through lockstep group 1.
    ''' </summary>
    Public Sub MoveAbs(ByVal Position As Integer, ByVal MaxSpeed As Integer)
        Dim Command As String = "move abs " & Position
        If MaxSpeed > 0 Then Command &= " " & MaxSpeed

        'Assumes only one axis to move and waits for the command to complete
        mMutex.WaitOne()
        Try
            GetResponseOf(1, 0, 1, Command)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    Public Sub MoveRel(ByVal Position As Integer)
        MoveRel(Position, 0)
    End Sub

    ''' <summary>
    ''' Same as MoveAbs but with "move rel"; Position may be negative, and a MaxSpeed of 0 or less
    ''' is omitted.
    ''' </summary>
    Public Sub MoveRel(ByVal Position As Integer, ByVal MaxSpeed As Integer)
        Dim Command As String = "move rel " & Position
        If MaxSpeed > 0 Then Command &= " " & MaxSpeed

        'Assumes only one axis to move and waits for the command to complete
        mMutex.WaitOne()
        Try
            GetResponseOf(1, 0, 1, Command)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Sends MotorSpeed unchanged, for example a value from the MotorSpeed conversion, through
    ''' lockstep group 1 like the other moves.
    ''' </summary>
    Public Sub MoveVel(ByVal MotorSpeed As Integer)
        'Assumes only one axis to move and waits for the command to complete
        mMutex.WaitOne()
        Try
            GetResponseOf(1, 0, 1, "move vel " & MotorSpeed)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Sends "/stop" with no address or axis and does not check the reply flag.
    ''' </summary>
    Public Sub Stopp()
        mMutex.WaitOne()
        Try
            GetResponseOf("stop")
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub
#End Region

#Region "Device Configuration"
    ''' <summary>
    ''' The getter reads one axis. The setter rejects negatives, and SendSetting throws if the
    ''' device rejects the value.
    ''' </summary>
    Property Acceleration(ByVal AxisNumber As Integer) As Integer
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get accel")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As Integer)
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If
            If value < 0 Then
                Throw New Exception("Acceleration cannot be less than 0.")
            End If

            mMutex.WaitOne()
            Try
                SendSetting(AxisNumber, "set accel " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Axis 0 addresses every axis of device 1 at once; the getter converts the whole reply data to
    ''' one Integer.
    ''' </summary>
    Property Acceleration() As Integer
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, 0, "get accel")
            Finally
                mMutex.ReleaseMutex()
            End Try


            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                Throw New Exception("Acceleration cannot be less than 0.")
            End If

            mMutex.WaitOne()
            Try
                SendSetting(0, "set accel " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Sends "axis restore" to axis 0 of device 1 without checking the reply flag.
    ''' </summary>
    Sub AxisRestore()
        mMutex.WaitOne()
        Try
            'Assumes that no single axis has been changed. Stored settings are used for both axes.
            GetResponseOf(1, 0, "axis restore")
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as Acceleration(AxisNumber), but the setter places no limit on the
    ''' value's sign.
    ''' </summary>
    Property MaxSpeed(ByVal AxisNumber As Integer) As Integer
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get maxspeed")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As Integer)
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If
            mMutex.WaitOne()
            Try
                SendSetting(AxisNumber, "set maxspeed " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' All-axes string form. The getter returns the reply data text unconverted. The setter
    ''' requires text that parses as Integer but sends the original text, such as "20000".
    ''' </summary>
    Property MaxSpeed() As String
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, 0, "get maxspeed")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As String)
            Dim MaxSpeed As Integer
            If Integer.TryParse(value, MaxSpeed) = False Then
                Throw New Exception("Invalid MaxSpeed: " & value)
            End If
            mMutex.WaitOne()
            Try
                SendSetting(0, "set maxspeed " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the per-axis direction as 0 or 1: the setter sends Convert.ToInt32 of the
    ''' Boolean, and the getter converts reply text such as "1" to True. AxisNumber is not
    ''' range-checked here, so 0 reaches every axis and a negative value omits the axis field.
    ''' </summary>
    Public Property DriverDirectionInverted(ByVal AxisNumber As Integer) As Boolean
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get driver.dir")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As Boolean)
            mMutex.WaitOne()
            Try
                SendSetting(AxisNumber, "set driver.dir " & Convert.ToInt32(value))
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Uses the same 0 or 1 mapping and axis handling as DriverDirectionInverted, for the encoder
    ''' direction.
    ''' </summary>
    Public Property EncoderDirectionInverted(ByVal AxisNumber As Integer) As Boolean
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get encoder.dir")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As Boolean)
            mMutex.WaitOne()
            Try
                SendSetting(AxisNumber, "set encoder.dir " & Convert.ToInt32(value))
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

#End Region

#Region "Closed-Loop Functionality Commands"

    ''' <summary>
    ''' Passes the value text through without numeric validation, so only a device rejection, raised
    ''' by SendSetting, stops a bad value.
    ''' </summary>
    Property LimitApproachMaxspeed(ByVal AxisNumber As Integer) As String
        Get
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, AxisNumber, "get limit.approach.maxspeed")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As String)
            If AxisNumber < 1 Then
                Throw New Exception("AxisNumber cannot be less than 1.")
            End If

            mMutex.WaitOne()
            Try
                SendSetting(AxisNumber, "set limit.approach.maxspeed " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' All-axes form; the setter checks that the text parses as Integer, then sends it unchanged.
    ''' </summary>
    Property LimitApproachMaxspeed() As String
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, 0, "get limit.approach.maxspeed")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As String)
            Dim MaxSpeed As Integer
            If Integer.TryParse(value, MaxSpeed) = False Then
                Throw New Exception("Invalid MaxSpeed: " & value)
            End If
            mMutex.WaitOne()
            Try
                SendSetting(0, "set limit.approach.maxspeed " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

#End Region

#Region "System Functionality Commands"

    ''' <summary>
    ''' The &amp; operator writes the enum's number into the command, so Advanced sends "set
    ''' system.access 2". The getter converts reply text such as "1" back to Normal.
    ''' </summary>
    Property SystemAccess() As SystemAccessValue
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, 0, "get system.access")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return DeviceResponse.CommandResponse
        End Get
        Set(ByVal value As SystemAccessValue)
            mMutex.WaitOne()
            Try
                SendSetting(0, "set system.access " & value)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Treats the reply data as a count of milliseconds.
    ''' </summary>
    ReadOnly Property SystemUptime() As Single_w_time
        Get
            mMutex.WaitOne()
            Dim DeviceResponse As MimeliaCommandResponse

            Try
                DeviceResponse = GetResponseOf(1, 0, "get system.uptime")
            Finally
                mMutex.ReleaseMutex()
            End Try

            Return New Single_w_time(DeviceResponse.CommandResponse, units.time.millisecond())
        End Get
    End Property

    ''' <summary>
    ''' Asks lockstep group 1 to print its setup. Only a rejection whose reason contains BADDATA, in
    ''' any letter case, counts as not synced; an OK reply or any other rejection returns True.
    ''' Single-axis systems throw before anything is sent.
    ''' </summary>
    Public Function IsSynced() As Boolean
        If mAxisCount < 2 Then
            Throw New Exception("IsSynced function is not supported when there is only 1 axis.")
        End If

        mMutex.WaitOne()
        Dim DeviceResponse As MimeliaCommandResponse

        Try
            DeviceResponse = GetResponseOf("lockstep 1 print")
        Finally
            mMutex.ReleaseMutex()
        End Try

        If String.IsNullOrWhiteSpace(DeviceResponse.CommandRejectedReason) = False AndAlso DeviceResponse.CommandRejectedReason.ToUpper.Contains("BADDATA") Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Enabling pairs axes 1 and 2 in lockstep group 1, and disabling removes the group. The reply
    ''' flag is not checked, so IsSynced is how to confirm the result.
    ''' </summary>
    Public Sub SyncAxes(ByVal Sync As Boolean)
        If mAxisCount < 2 Then
            Throw New Exception("SyncAxes function is not supported when there is only 1 axis.")
        End If

        mMutex.WaitOne()
        Try
            If Sync Then
                GetResponseOf("lockstep 1 setup enable 1 2")
            Else
                GetResponseOf("lockstep 1 setup disable")
            End If
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Parses one reply line by fixed character offsets. The data after the warning flag goes to
    ''' CommandResponse on OK and to CommandRejectedReason on RJ, and the other field stays Nothing.
    ''' </summary>
    Class MimeliaCommandResponse
        Private mDeviceAddress As Integer
        Private mAxisNumber As Integer
        Private mMessageID As Nullable(Of Integer)
        Private mReplyFlag As ReplyFlagValue
        Private mStatus As StatusValue
        Private mWarningFlag As String
        Private mCommandRejectedReason As String
        Private mCommandResponse As String

        Public Sub New(ByVal Response As String)
            Me.New(Response, False)
        End Sub

        Public Sub New(ByVal Response As String, ByVal IncludesMessageID As Boolean)
            If String.IsNullOrWhiteSpace(Response) Then Throw New Exception("The device response was null.")
            If Response.StartsWith("@") = False Then Throw New Exception("Invalid device response: Received: " & Response)

            Dim DeviceAddressString As String = Response.Substring(1, 2)
            If Integer.TryParse(DeviceAddressString, mDeviceAddress) = False Then Throw New Exception("Invalid device response: Unexpected DeviceAddress " & DeviceAddressString)

            Dim AxisNumberString As String = Response.Substring(4, 1)
            If Integer.TryParse(AxisNumberString, mAxisNumber) = False Then Throw New Exception("Invalid device response: Unexpected AxisNumber " & AxisNumberString)

            Dim ReplyFlagIndex As Integer = 6
            Dim StatusIndex As Integer
            Dim WarningFlagIndex As Integer

            If IncludesMessageID Then
                ' A message ID occupies indices 6-7 and pushes every later field three characters
                ' right, so "@01 0 05 OK IDLE -- 0" gives ID 5 with the flag at index 9.
                ReplyFlagIndex += 3 'Account for the Message ID

                Dim MessageIDString As String = Response.Substring(ReplyFlagIndex - 3, 2)
                Dim MessageIDValue As Integer
                If Integer.TryParse(MessageIDString, MessageIDValue) = False Then Throw New Exception("Invalid device response: Unexpected MessageID " & MessageIDString)
                mMessageID = MessageIDValue
            End If

            Dim ReplyFlagString As String
            Try
                ReplyFlagString = Response.Substring(ReplyFlagIndex, 2)
            Catch ex As Exception
                Throw New Exception("Invalid device response: Unable to parse ReplyFlag bytes.")
            End Try

            Select Case ReplyFlagString
                Case ReplyFlagValue.OK.ToString, ReplyFlagValue.RJ.ToString
                Case Else
                    Throw New Exception("Invalid device response: Unexpected ReplyFlag: " & ReplyFlagString)
            End Select

            ' Cannot fail here, because the Select above has already limited the text to a member
            ' name.
            mReplyFlag = [Enum].Parse(GetType(ReplyFlagValue), ReplyFlagString)

            StatusIndex = ReplyFlagIndex + 3
            Dim StatusString As String
            Try
                StatusString = Response.Substring(StatusIndex, 4)
            Catch ex As Exception
                Throw New Exception("Invalid device response: Unable to parse Status bytes.")
            End Try

            Select Case StatusString
                Case StatusValue.IDLE.ToString, StatusValue.BUSY.ToString
                Case Else
                    Throw New Exception("Invalid device response: Unexpected Status:" & StatusString)
            End Select
            mStatus = [Enum].Parse(GetType(StatusValue), StatusString)

            ' The status is four characters plus one space, so the warning flag starts five
            ' characters after it.
            WarningFlagIndex = StatusIndex + 5
            Dim WarningFlagString As String
            Try
                WarningFlagString = Response.Substring(WarningFlagIndex, 2)
            Catch ex As Exception
                Throw New Exception("Invalid device response: Unable to parse WarningFlag bytes.")
            End Try
            mWarningFlag = WarningFlagString

            ' If the reply ends before the data offset, Substring throws and the exception is
            ' swallowed, leaving the field Nothing.
            Select Case mReplyFlag
                Case ReplyFlagValue.OK
                    Try
                        mCommandResponse = Response.Substring(WarningFlagIndex + 3).Trim
                    Catch ex As Exception
                    End Try
                Case ReplyFlagValue.RJ
                    Try
                        mCommandRejectedReason = Response.Substring(WarningFlagIndex + 3).Trim
                    Catch ex As Exception
                    End Try
            End Select

            'Command Response Message format:
            '@ DeviceAddress AxisNumber [MessageID] [ReplyFlag] [Status] [WarningFlag] [NumericData][Delimiter]
            '        The square brackets bound data that our library does not currently utilize, other than the MessageID.
            '        [NumericData] is only present in response to a command from the 'get' group
            'EX: "@ 01 0 OK IDLE -- 02469\r\n"
            '           "@ 01 0 1 OK IDLE -- 02469\r\n"
            'In the above we have Device Address = 01, Axis Number = 0, no MessageID, ReplyFlag = "OK", Status = "IDLE", no WarningFlag, and NumericData = 02469
        End Sub

        ReadOnly Property DeviceAddress As Integer
            Get
                Return mDeviceAddress
            End Get
        End Property

        ReadOnly Property AxisNumber As Integer
            Get
                Return mAxisNumber
            End Get
        End Property

        ReadOnly Property MessageID As Nullable(Of Integer)
            Get
                Return mMessageID
            End Get
        End Property

        ReadOnly Property ReplyFlag As ReplyFlagValue
            Get
                Return mReplyFlag
            End Get
        End Property

        ReadOnly Property Status As StatusValue
            Get
                Return mStatus
            End Get
        End Property

        ReadOnly Property WarningFlag() As String
            Get
                Return mWarningFlag
            End Get
        End Property

        ReadOnly Property CommandResponse As String
            Get
                Return mCommandResponse
            End Get
        End Property

        ReadOnly Property CommandRejectedReason As String
            Get
                Return mCommandRejectedReason
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Message is fixed text built from MotorAddress; the optional DetailedInformation is kept
    ''' separately in Details and is not part of Message.
    ''' </summary>
    Class ResponseWarningFlagException
        Inherits Exception

        Private mMotorAddress As Byte
        Private mDetails As String

        Public ReadOnly Property MotorAddress() As Byte
            Get
                Return (mMotorAddress)
            End Get
        End Property

        Public Overrides ReadOnly Property Message() As String
            Get
                Return "The selected SmartMotor address (" & mMotorAddress & ") is outside the allowable range (0-115)."
            End Get
        End Property

        Public ReadOnly Property Details() As String
            Get
                Return (mDetails)
            End Get
        End Property

        Public Sub New(ByVal MotorAddress As Byte, Optional ByVal DetailedInformation As String = "")
            mMotorAddress = MotorAddress
            mDetails = DetailedInformation
        End Sub
    End Class

    ''' <summary>
    ''' Sends a bare "/" line with no command and returns only the reply's status field, IDLE or
    ''' BUSY.
    ''' </summary>
    Function Status() As StatusValue
        mMutex.WaitOne()
        Dim DeviceResponse As MimeliaCommandResponse

        Try
            DeviceResponse = GetResponseOf(String.Empty)
        Finally
            mMutex.ReleaseMutex()
        End Try

        Return DeviceResponse.Status
    End Function

    ''' <summary>
    ''' Device-wide warnings, without clearing.
    ''' </summary>
    Function Warnings() As List(Of String)
        Return Warnings(0, False)
    End Function

    Function Warnings(ByVal Clear As Boolean) As List(Of String)
        Return Warnings(0, Clear)
    End Function

    ''' <summary>
    ''' Axis 0 queries device 1 as a whole; any other value queries one axis, and Clear appends "
    ''' clear". The reply data should start with a two-digit count followed by space-separated
    ''' items. "02 AA BB" gives a list of AA and BB, while a count of 00 gives an empty list.
    ''' </summary>
    Function Warnings(ByVal AxisNumber As Integer, ByVal Clear As Boolean) As List(Of String)
        If AxisNumber < 0 Then
            Throw New Exception("AxisNumber cannot be less than 0.")
        End If

        Dim WarningsCommand As String = "warnings"
        If Clear Then WarningsCommand &= " clear"
        mMutex.WaitOne()
        Dim DeviceResponse As MimeliaCommandResponse

        Try
            If AxisNumber = 0 Then
                DeviceResponse = GetResponseOf(1, WarningsCommand)
            Else
                DeviceResponse = GetResponseOf(1, AxisNumber, WarningsCommand)
            End If
        Finally
            mMutex.ReleaseMutex()
        End Try

        ' Only the first two characters must be digits; data that does not start that way throws.
        Dim pattern As New Regex("^(\d{2}).*")
        Dim RegexMatch As Match = pattern.Match(DeviceResponse.CommandResponse)
        If RegexMatch.Success = False Then Throw New Exception("Unexpected Warnings Response: " & DeviceResponse.CommandResponse)

        Dim WarningList As New List(Of String)
        'If group 1 of the response is simply 0, there are no warnings
        If RegexMatch.Groups(1).Value = 0 Then Return WarningList

        ' Drops the count text, leaving one entry per space-separated item that followed it.
        WarningList = DeviceResponse.CommandResponse.Split(CChar(" ")).ToList
        WarningList.RemoveAt(0)
        Return WarningList
    End Function

    ''' <summary>
    ''' Sends a set command to device 1 and throws when the device rejects it.
    ''' </summary>
    Private Sub SendSetting(ByVal AxisNumber As Integer, ByVal Command As String)
        ' Callers hold mMutex. An RJ reply throws with the full command text, and an OK reply is
        ' discarded.
        If GetResponseOf(1, AxisNumber, Command).ReplyFlag = ReplyFlagValue.RJ Then
            Throw New Exception("The device rejected: " & Command)
        End If
    End Sub

    ''' <summary>
    ''' Omits both address and axis, so the line is just "/" plus the command, as used for "stop"
    ''' and "get pos".
    ''' </summary>
    Private Function GetResponseOf(ByVal Command As String) As MimeliaCommandResponse
        Return GetResponseOf(-1, -1, 0, -1, Command)
    End Function

    ''' <summary>
    ''' Device-level form: axis 0 with no lockstep group.
    ''' </summary>
    Private Function GetResponseOf(ByVal DeviceAddress As Integer, ByVal Command As String) As MimeliaCommandResponse
        Return GetResponseOf(DeviceAddress, 0, -1, Command)
    End Function

    Private Function GetResponseOf(ByVal DeviceAddress As Integer, ByVal AxisNumber As Integer, ByVal Command As String) As MimeliaCommandResponse
        Return GetResponseOf(DeviceAddress, AxisNumber, -1, Command)
    End Function

    ''' <summary>
    ''' Adds a lockstep group; values of 0 or less are left out of the line.
    ''' </summary>
    Private Function GetResponseOf(ByVal DeviceAddress As Integer, ByVal AxisNumber As Integer, ByVal LockstepPairing As Integer, ByVal Command As String) As MimeliaCommandResponse
        Return GetResponseOf(DeviceAddress, AxisNumber, LockstepPairing, -1, Command)
    End Function

    ''' <summary>
    ''' Formats, sends and parses one exchange. Address and axis are each omitted when negative;
    ''' with address 1 and axis 2 the line starts "/ 1  2 ". A message ID requires both, and
    ''' whenever one is given the reply is parsed with the ID offset.
    ''' </summary>
    Private Function GetResponseOf(ByVal DeviceAddress As Integer, ByVal AxisNumber As Integer, ByVal LockstepPairing As Integer, ByVal MessageID As Integer, ByVal Command As String) As MimeliaCommandResponse
        ' Paces every exchange through the shared timer created in Init.
        myLineDelay.Wait(40)

        Dim TransmitString As String = "/"

        ' Negative means omit; 0 to 99 is written between spaces; anything above 99 throws.
        Select Case DeviceAddress
            Case Is < 0 'Not defined
            Case Is > 99
                Throw New Exception("Invalid DeviceAddress: " & DeviceAddress)
            Case Else
                TransmitString &= " " & DeviceAddress.ToString() & " "
        End Select

        ' Axis numbers above mAxisCount throw, which is why Init reads the count before any
        ' per-axis call.
        Select Case AxisNumber
            Case Is < 0 'Not defined
            Case Is > mAxisCount
                Throw New Exception("Invalid AxisNumber: " & AxisNumber & "; the maximum AxisNumber is " & mAxisCount)
            Case Else
                TransmitString &= " " & AxisNumber & " "
        End Select

        If LockstepPairing > 0 Then
            TransmitString &= "lockstep " & LockstepPairing & " "
        End If

        If MessageID > -1 Then
            If DeviceAddress < 0 Or AxisNumber < 0 Then Throw New Exception("Both the DeviceAddress and AxisNumber are required in order to include a MessageID.")
            TransmitString &= MessageID & " "
        End If

        ' The CR LF delimiter ends every transmitted line, including the empty command that Status
        ' sends.
        TransmitString &= Command & CommandDelimiter

        mSerialIO.Transmit(TransmitString, 100)

        Dim ReceivedData As String
        Dim TerminationCharacter As Char = ControlChars.Lf

        ' Reads up to a line feed. The two SerialIO failures are rethrown as messages naming the
        ' command; other exceptions pass through unchanged.
        Try
            ReceivedData = mSerialIO.Receive(TerminationCharacter, 2000)
        Catch ex As SerialIO.Exceptions.NoBytesReceived
            Throw New Exception("The device did not respond to: " & Command)
        Catch ex As SerialIO.Exceptions.ExpectedCharacterNeverReceived
            Throw New Exception("The device response from '" & Command & "' did not include the expected terminating character (Chr(10)).")
        End Try

        ' A reply of only whitespace counts as no reply.
        If String.IsNullOrWhiteSpace(ReceivedData) Then Throw New Exception("The device did not respond to: " & Command)

        'Log the event
        Dim LogData As String = ReceivedData.Replace(vbCr, "\r")
        ' CR and LF appear as literal \r and \n, so each exchange logs on one line next to the
        ' sent text.
        LogData = LogData.Replace(vbLf, "\n")
        LogFile.info("MotionSystemDemo", "Mimelia Response from '" & TransmitString.Trim & "': " & LogData)

        ' MessageID > -1 tells the parser whether to expect the ID field.
        Return New MimeliaCommandResponse(ReceivedData, MessageID > -1)
    End Function

    ''' <summary>
    ''' Closes the port only when Init had succeeded and clears the flag so Init can open it again;
    ''' cached axis data such as mAxisCount is kept.
    ''' </summary>
    Public Sub ShutDown()
        If mInitialized = True Then
            mSerialIO.ShutDown()
            mSerialIO = Nothing

            mInitialized = False
        End If
    End Sub
#End Region
End Class
