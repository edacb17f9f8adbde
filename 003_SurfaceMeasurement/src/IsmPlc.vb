Option Explicit On
Option Strict On

Imports System.Threading
Imports VelmeRel.Modbus
Imports VelmeRel.PortIO.SerialIO
Imports VelmeRel.Utility

''' <summary>
''' The ISM machine's PLC (door, MCR/E-stop input, chuck pins, vacuum valve, grating sensor and the
''' two lights), on the same MEWTOCOL link and register layout as TtsmPlc:
''' register 0 takes a command and registers 1 onward its arguments (2 set output: 1 external
''' light, 2 internal light, 3 vacuum valve, then 0 or 1; 3 chuck pins: 1 extend, 0 retract;
''' 4 initialize the chuck pins; 6 reset alarms and warnings; 8 power-on defaults). Registers 27,
''' 28 and 29 hold the alarm, warning and status bits (StatusValue).
''' </summary>
Public Class IsmPlc
#Region "Enumerations"
    ''' <summary>
    ''' Single-bit masks of the status register. StatusChanged reports each set bit by its mask.
    ''' </summary>
    Public Enum StatusValue As Integer
        DoorOpen = 1                 'Bit 0
        PinsRetracted = 2            'Bit 1
        PinsExtended = 4             'Bit 2
        VacuumOn = 8                 'Bit 3
        ExternalLightOn = 16         'Bit 4
        InternalLightOn = 32         'Bit 5
        GratingUp = 64               'Bit 6
        PinsInitialized = 128        'Bit 7
        ExternalEStopInput = 256     'Bit 8
    End Enum

    Public Enum PinStateValue As Integer
        Retracted = 0
        Extended = 1
        Unknown = 2
    End Enum

    Public Enum AlarmValue As Integer
        EStop = 1
        DoorOpenedDuringMotion = 2
        PinMotionTimeout = 4
        VacuumNotReached = 8
    End Enum

    Public Enum WarningValue As Integer
        LowAirPressure = 1
        LightFailure = 2
    End Enum

    Protected Enum WhatChangedValue As Integer
        Alarm
        Warning
        Status
    End Enum
#End Region

#Region "Events"
    Public Event AlarmChanged(sender As Object, Alarms As List(Of Integer))
    Public Event WarningChanged(sender As Object, Warnings As List(Of Integer))
    Public Event StatusChanged(sender As Object, Status As List(Of Integer))

    Protected Sub RaiseAlarmWarningStatusChangedEvent(WhatChanged As WhatChangedValue, Info As List(Of Integer))
        Dim Args() As Object = {Me, Info}
        Select Case WhatChanged
            Case WhatChangedValue.Alarm
                Misc.AsynchronousEventRaiser(AlarmChangedEvent, Args)
            Case WhatChangedValue.Warning
                Misc.AsynchronousEventRaiser(WarningChangedEvent, Args)
            Case WhatChangedValue.Status
                Misc.AsynchronousEventRaiser(StatusChangedEvent, Args)
        End Select
    End Sub
#End Region

#Region "Constructor and Initialization"
    Public Sub New()
        mMutex = New Mutex
        mPLC = New GenericMewtocolComDevice("COM1", BaudRateValue.br115200_bps, 1)
        mPollingThread = New Thread(AddressOf DoWork)
        mPollingThread.IsBackground = True
    End Sub

    ''' <summary>
    ''' Opens the link and reads the status once; polling starts only when that read succeeds.
    ''' </summary>
    Public Sub Init()
        If mInitialized Then Exit Sub
        Try
            mPLC.Init()
            Dim Dummy As Integer = Me.Status
        Catch TheException As Exception
            mPLC.ShutDown()
            Throw New Exception("An Error occurred initializing the ISM PLC: " & vbLf & TheException.Message)
        End Try
        mPollingThread.Start()
        mInitialized = True
    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mInitialized
        End Get
    End Property

    Public Sub Shutdown()
        If Not mInitialized Then Exit Sub
        mStopPolling = True
        mPollingThread.Join()
        mPLC.ShutDown()
        mInitialized = False
    End Sub
#End Region

#Region "DoWork"
    Private Sub DoWork()
        Do Until mStopPolling
            Thread.Sleep(250)
            Dim Values() As Short
            Try
                Values = ReadRegisters(AlarmAddress, 3)
            Catch ex As Exception
                Continue Do
            End Try
            ' Nothing is raised until a register first differs from 0; after that an empty list
            ' means every bit has cleared.
            If Values(0) <> LastAlarmValue Then
                LastAlarmValue = Values(0)
                RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Alarm, SetBits(LastAlarmValue, GetType(AlarmValue)))
            End If
            If Values(1) <> LastWarningValue Then
                LastWarningValue = Values(1)
                RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Warning, SetBits(LastWarningValue, GetType(WarningValue)))
            End If
            If Values(2) <> LastStatusValue Then
                LastStatusValue = Values(2)
                RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Status, SetBits(LastStatusValue, GetType(StatusValue)))
            End If
        Loop
    End Sub

    ''' <summary>
    ''' The masks of EnumType that are set in Value, in a new list for each event.
    ''' </summary>
    Private Shared Function SetBits(Value As Integer, EnumType As Type) As List(Of Integer)
        Dim Bits As New List(Of Integer)
        For Each Mask As Integer In [Enum].GetValues(EnumType)
            If (Value And Mask) = Mask Then Bits.Add(Mask)
        Next
        Return Bits
    End Function
#End Region

#Region "Alarms, Warnings, and Status"
    Public ReadOnly Property Alarm() As Integer
        Get
            Return ReadRegisters(AlarmAddress, 1)(0)
        End Get
    End Property

    Public ReadOnly Property Warning() As Integer
        Get
            Return ReadRegisters(WarningAddress, 1)(0)
        End Get
    End Property

    ''' <summary>
    ''' The status bits as the machine shows them now (StatusValue masks). Reading clears nothing.
    ''' </summary>
    Public ReadOnly Property Status() As Integer
        Get
            Return ReadRegisters(StatusAddress, 1)(0)
        End Get
    End Property

    Private Function StatusBit(Bit As StatusValue) As Boolean
        Return (Status And Bit) = Bit
    End Function

    Public ReadOnly Property DoorOpen() As Boolean
        Get
            Return StatusBit(StatusValue.DoorOpen)
        End Get
    End Property

    ''' <summary>
    ''' True while the external E-stop (MCR) input is active.
    ''' </summary>
    Public ReadOnly Property ExternalEStopInput() As Boolean
        Get
            Return StatusBit(StatusValue.ExternalEStopInput)
        End Get
    End Property

    Public ReadOnly Property PinsInitialized() As Boolean
        Get
            Return StatusBit(StatusValue.PinsInitialized)
        End Get
    End Property

    ''' <summary>
    ''' True while the grating is at its load (top) position sensor.
    ''' </summary>
    Public ReadOnly Property GratingUp() As Boolean
        Get
            Return StatusBit(StatusValue.GratingUp)
        End Get
    End Property

    ''' <summary>
    ''' Unknown while the pins are between their sensors (moving, or not initialized).
    ''' </summary>
    Public ReadOnly Property PinState() As PinStateValue
        Get
            Dim Value As Integer = Status
            If (Value And StatusValue.PinsExtended) <> 0 Then Return PinStateValue.Extended
            If (Value And StatusValue.PinsRetracted) <> 0 Then Return PinStateValue.Retracted
            Return PinStateValue.Unknown
        End Get
    End Property

    Public Sub ResetAlarmsAndWarnings()
        Command(ResetAlarmsAndWarningsCommand)
    End Sub

    Public Sub ResetToPowerOnDefaults()
        Command(ResetToPowerOnDefaultsCommand)
    End Sub
#End Region

#Region "Outputs"
    Public Property ExternalLight() As Boolean
        Get
            Return StatusBit(StatusValue.ExternalLightOn)
        End Get
        Set(ByVal Value As Boolean)
            Command(SetOutputCommand, ExternalLightOutput, CShort(If(Value, 1, 0)))
        End Set
    End Property

    Public Property InternalLight() As Boolean
        Get
            Return StatusBit(StatusValue.InternalLightOn)
        End Get
        Set(ByVal Value As Boolean)
            Command(SetOutputCommand, InternalLightOutput, CShort(If(Value, 1, 0)))
        End Set
    End Property

    ''' <summary>
    ''' True while the vacuum valve is open and the chuck holds vacuum.
    ''' </summary>
    Public ReadOnly Property VacuumValve() As Boolean
        Get
            Return StatusBit(StatusValue.VacuumOn)
        End Get
    End Property

    ''' <summary>
    ''' Opens or closes the vacuum valve; with Wait the call returns once the status follows.
    ''' </summary>
    Public Sub Vacuum(ByVal State As Boolean, ByVal Wait As Boolean)
        Command(SetOutputCommand, VacuumOutput, CShort(If(State, 1, 0)))
        If Wait Then WaitForStatus(StatusValue.VacuumOn, State, "vacuum " & If(State, "on", "off"))
    End Sub
#End Region

#Region "Chuck Pins"
    Public Sub ExtendPins(ByVal WaitUntilExtended As Boolean)
        Command(PinsCommand, 1)
        If WaitUntilExtended Then WaitForStatus(StatusValue.PinsExtended, True, "chuck pins extended")
    End Sub

    Public Sub RetractPins(ByVal WaitUntilRetracted As Boolean)
        Command(PinsCommand, 0)
        If WaitUntilRetracted Then WaitForStatus(StatusValue.PinsRetracted, True, "chuck pins retracted")
    End Sub

    ''' <summary>
    ''' Homes the chuck pins and returns once the PLC reports them initialized.
    ''' </summary>
    Public Sub InitializeChuckPins()
        Command(InitializeChuckPinsCommand)
        WaitForStatus(StatusValue.PinsInitialized, True, "chuck pins initialized")
    End Sub

    Private Sub WaitForStatus(Bit As StatusValue, State As Boolean, Description As String)
        Dim Deadline As Date = Now.AddMilliseconds(MotionTimeoutMs)
        Do Until StatusBit(Bit) = State
            If Now > Deadline Then Throw New TimeoutException("The ISM PLC did not report " & Description & " within " & MotionTimeoutMs \ 1000 & " s.")
            Thread.Sleep(50)
        Loop
    End Sub
#End Region

#Region "Register Access"
    ''' <summary>
    ''' Writes the command and waits until the PLC has taken it (register 0 back to 0), so the next
    ''' command cannot overwrite it; -1 in register 0 means the PLC refused it.
    ''' </summary>
    Private Sub Command(ByVal Code As Short, ByVal ParamArray Arguments() As Short)
        Dim Values As New List(Of Short) From {Code}
        Values.AddRange(Arguments)
        mMutex.WaitOne()
        Try
            mPLC.Write(CommandAddress, Values.ToArray)
            Dim Deadline As Date = Now.AddMilliseconds(CommandTimeoutMs)
            Do
                Dim Pending As Short = mPLC.Read(CommandAddress)
                If Pending = 0 Then Exit Do
                If Pending = -1 OrElse Now > Deadline Then
                    mPLC.Write(CommandAddress, 0)
                    Throw New Exception("The ISM PLC " & If(Pending = -1, "refused", "did not take") & " command " & Code & ".")
                End If
                Thread.Sleep(20)
            Loop
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub

    Private Function ReadRegisters(ByVal Address As Short, ByVal Count As Integer) As Short()
        mMutex.WaitOne()
        Try
            Return mPLC.Read(Address, Count)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Function
#End Region

#Region "Properties and Data Members"
    Private Const CommandAddress As Short = 0
    Private Const AlarmAddress As Short = 27
    Private Const WarningAddress As Short = 28
    Private Const StatusAddress As Short = 29
    Private Const SetOutputCommand As Short = 2
    Private Const PinsCommand As Short = 3
    Private Const InitializeChuckPinsCommand As Short = 4
    Private Const ResetAlarmsAndWarningsCommand As Short = 6
    Private Const ResetToPowerOnDefaultsCommand As Short = 8
    Private Const ExternalLightOutput As Short = 1
    Private Const InternalLightOutput As Short = 2
    Private Const VacuumOutput As Short = 3
    Private Const MotionTimeoutMs As Integer = 15000
    Private Const CommandTimeoutMs As Integer = 1000

    Private mPLC As GenericMewtocolComDevice
    Private mInitialized As Boolean
    Private mStopPolling As Boolean
    Private mMutex As Mutex
    Private mPollingThread As Thread
    Private LastAlarmValue As Integer
    Private LastWarningValue As Integer
    Private LastStatusValue As Integer
#End Region

End Class
