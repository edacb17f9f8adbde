' Wraps a serial-connected PLC. Init opens a GenericMewtocolComDevice on COM1, checks the device's
' identity registers, and then starts a background thread that polls it. In this class every
' register read and write is made while holding mMutex, so the polling thread and callers on other
' threads cannot interleave requests on the port. Commands are sent by writing a command word,
' sometimes followed by arguments, starting at register 0. DoWork reads the alarm, warning and
' status words every 250 ms, clears them on the PLC, and raises the matching changed event only
' when a word differs from the last one it saw. Shutdown stops the polling and leaves the object
' ready for Init to run again.
Option Explicit On
Option Strict On

Imports System.Threading
Imports VelmeRel.Modbus
Imports VelmeRel.PortIO.SerialIO
Imports VelmeRel.Utility

Public Class TtsmPlc
#Region "Enumerations"
    ''' <summary>
    ''' Bit flags of the status word. DoWork reports each member whose bits are all set in the word.
    ''' </summary>
    Public Enum StatusValue As Integer
        ScanningLightOn = 1          'Bit 0
    End Enum

    Public Enum PinStateValue As Integer
        Retracted = 0
        Extended = 1
        Unknown = 2
    End Enum
#End Region

#Region "Alarms,Warnings, and Status"
    ''' <summary>
    ''' This enum's only member is 0, and (word And 0) = 0 holds for any word. So whenever the alarm
    ''' word is nonzero, the list DoWork reports holds just 0.
    ''' </summary>
    Public Enum AlarmValue As Integer
        Undefined = 0
    End Enum

    ''' <summary>
    ''' As with AlarmValue, a nonzero warning word makes DoWork report a list containing only 0.
    ''' </summary>
    Public Enum WarningValue As Integer
        Undefined = 0
    End Enum

    ''' <summary>
    ''' Tells RaiseAlarmWarningStatusChangedEvent which of the three events to fire.
    ''' </summary>
    Protected Enum WhatChangedValue As Integer
        Alarm
        Warning
        Status
    End Enum

    ''' <summary>
    ''' Holds the raw register words read in one pass by GetAlarmsWarningsAndMessages. They are
    ''' widened from Short, so a word with its top bit set arrives here as a negative number.
    ''' </summary>
    Public Class AlarmsWarningsAndStatus
        Public Alarm As Integer
        Public Warning As Integer
        Public Status As Integer
    End Class
    ''' <summary>
    ''' Replaced on every successful poll in DoWork; no other member of this class reads it.
    ''' </summary>
    Private mAlarmsWarningsAndStatus As New AlarmsWarningsAndStatus

    ' Must be public because Forms will be responding to these events.
#Region "Events"
    Public Event AlarmChanged(sender As Object, Alarms As List(Of Integer))
    Public Event WarningChanged(sender As Object, Warnings As List(Of Integer))
    Public Event StatusChanged(sender As Object, Status As List(Of Integer))

    ''' <summary>
    ''' Packs the sender and the list into the argument array, then hands the event's hidden
    ''' ...Event delegate field to Misc.AsynchronousEventRaiser. That field is Nothing when no
    ''' handler is attached.
    ''' </summary>
    Protected Sub RaiseAlarmWarningStatusChangedEvent(WhatChanged As WhatChangedValue, Info As List(Of Integer))
        Dim Args(1) As Object
        Args(0) = Me
        Args(1) = Info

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
#End Region

#Region "Constructor and Initialization"
    ''' <summary>
    ''' Returns at once if Init already succeeded. If any check fails, the port is shut down and a
    ''' wrapped exception is thrown. In that case mInitialized stays False and polling never starts,
    ''' so Init can be called again.
    ''' </summary>
    Public Sub Init()
        If mInitialized Then Exit Sub

        ' These expected values are compared with registers 20, 25 and 21 below. The type and
        ' firmware values appear in hex in the error text.
        Dim CorrectDeviceId As Integer = 950
        Dim CorrectPlcType As Integer = 1093  ' Fuji NB10W (AFPN)
        Dim MinimumFirmwareVersion As Integer = 8194

        Try
            'Open the Com port and initialize the PLC
            mPLC.Init()

            ' Each identity property takes mMutex itself; Init holds no lock of its own here.
            Dim DeviceId As Integer = Me.DeviceId
            'If the DeviceID is incorrect then we are talking with the wrong PLC (or it hasn't powered up yet)
            If DeviceId <> CorrectDeviceId Then
                Throw (New Exception(("An error occurred initializing the PLC: " & vbLf & "Incorrect DeviceID: " & DeviceId & " (Expecting " & CorrectDeviceId & ")")))
            End If

            Dim ActualPlcType As Integer = Me.PLCType
            If ActualPlcType <> CorrectPlcType Then
                Throw (New Exception(("An error occurred initializing the PLC: " & vbLf & "Incorrect PLC Type: " & ActualPlcType.ToString("X4") & " (Expecting " & CorrectPlcType.ToString("X4") & ")")))
            End If

            Dim FirmwareVersion As Integer = Me.FirmwareVersion
            If FirmwareVersion < MinimumFirmwareVersion Then
                Throw (New Exception(("An error occurred initializing the PLC: " & vbLf & "TTSM-JS requires firmware version " & MinimumFirmwareVersion.ToString("X4") & " or greater." & vbLf & "(Current PLC firmware version is " & FirmwareVersion.ToString("X4") & ".)")))
            End If
        Catch TheException As Exception
            mPLC.ShutDown()
            Throw (New Exception("An Error occurred initializing the PLC: " & vbLf & TheException.Message))
        End Try

        ' The thread starts only after every identity check has passed, so polling never runs
        ' against a device that failed them.
        mPollingThread.Start()
        mInitialized = True
    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mInitialized
        End Get
    End Property

    ''' <summary>
    ''' Does nothing if Init never succeeded. A Thread that has run cannot be started again, so a
    ''' fresh background thread is built here for the next Init.
    ''' </summary>
    Public Sub Shutdown()
        If Not mInitialized Then Exit Sub
        mPollingThread.Abort()
        mPLC.ShutDown()
        mPollingThread = New System.Threading.Thread(AddressOf DoWork)
        mPollingThread.IsBackground = True
        mInitialized = False
    End Sub
#End Region

#Region "DoWork"
    ''' <summary>
    ''' Loops until Shutdown aborts the thread. Example: if the status word goes from 0 to 1,
    ''' StatusChanged fires with {1}; when it drops back to 0, StatusChanged fires with an empty
    ''' list.
    ''' </summary>
    Private Sub DoWork()
        Dim AlarmList As New List(Of Integer)
        Dim WarningList As New List(Of Integer)
        Dim StatusList As New List(Of Integer)

        Do
            ' Sleeps before each poll, giving about four polls per second.
            Thread.Sleep(250)

            Try
                mAlarmsWarningsAndStatus = GetAlarmsWarningsAndMessages()
            Catch ex As Exception
                ' A failed read leaves the Last values untouched, so the next successful poll
                ' still compares against the last good reading.
                Continue Do
            End Try

            ' Nothing is raised unless at least one of the three words changed.
            If (mAlarmsWarningsAndStatus.Alarm = LastAlarmValue) And _
               (mAlarmsWarningsAndStatus.Warning = LastWarningValue) And _
               (mAlarmsWarningsAndStatus.Status = LastStatusValue) Then
                Continue Do
            End If

            ' Each word is checked on its own, so one poll can raise up to three events, in the
            ' order status, warning, alarm.
            If mAlarmsWarningsAndStatus.Status <> LastStatusValue Then
                LastStatusValue = mAlarmsWarningsAndStatus.Status
                ' A new list is built for each event, so a list already given to handlers is not
                ' changed by later polls.
                StatusList = New List(Of Integer)
                If LastStatusValue = 0 Then   'There are no active statuses
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Status, StatusList)
                Else
                    ' Example: a status word of 3 matches only ScanningLightOn (1), giving {1}. A
                    ' word of 2 matches no flag and yields an empty list even though it is
                    ' nonzero.
                    For Each Value As Integer In [Enum].GetValues(GetType(StatusValue))
                        If (LastStatusValue And Value) = Value Then
                            StatusList.Add(Value)
                        End If
                    Next
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Status, StatusList)
                End If
            End If

            If mAlarmsWarningsAndStatus.Warning <> LastWarningValue Then
                LastWarningValue = mAlarmsWarningsAndStatus.Warning
                WarningList = New List(Of Integer)
                If LastWarningValue = 0 Then   'There are no active warnings
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Warning, WarningList)
                Else
                    For Each Value As Integer In [Enum].GetValues(GetType(WarningValue))
                        If (LastWarningValue And Value) = Value Then
                            WarningList.Add(Value)
                        End If
                    Next
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Warning, WarningList)
                End If
            End If

            If mAlarmsWarningsAndStatus.Alarm <> LastAlarmValue Then
                LastAlarmValue = mAlarmsWarningsAndStatus.Alarm
                AlarmList = New List(Of Integer)
                If LastAlarmValue = 0 Then   'There are no active alarms
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Alarm, AlarmList)
                Else
                    For Each Value As Integer In [Enum].GetValues(GetType(AlarmValue))
                        If (LastAlarmValue And Value) = Value Then
                            AlarmList.Add(Value)
                        End If
                    Next
                    RaiseAlarmWarningStatusChangedEvent(WhatChangedValue.Alarm, AlarmList)
                End If
            End If
        Loop
    End Sub
#End Region

#Region "Resetting to power on defaults"
    ''' <summary>
    ''' Writes command 8 to the command register 0.
    ''' </summary>
    Public Sub ResetToPowerOnDefaults()
        Const ResetToPowerOnDefaultsAddress As Short = 0
        Const ResetToPowerOnDefaultsCommand As Short = 8

        mMutex.WaitOne()
        Try
            mPLC.Write(ResetToPowerOnDefaultsAddress, ResetToPowerOnDefaultsCommand)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub
#End Region

#Region "Scanning Light"
    ''' <summary>
    ''' The getter reads Status, which also sends reset command 6, so reading this property also
    ''' clears the PLC's alarm and warning registers. Status takes mMutex again inside this lock;
    ''' that does not block because a Mutex can be re-entered by the thread that owns it.
    ''' </summary>
    Public Property ScanningLight() As Boolean
        Get
            mMutex.WaitOne()
            Try
                Return Convert.ToBoolean(Status And StatusValue.ScanningLightOn)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter writes command 2, subcommand 1 and the on/off flag into registers 0–2 in
            ' a single write.
            Dim WriteValueList As New List(Of Short)
            Const SetScanningLightCommand As Short = 2
            Const ScanningLightSubcommand As Short = 1
            Const ScanningLightAddress As Short = 0

            mMutex.WaitOne()
            Try
                WriteValueList.Add(SetScanningLightCommand)
                WriteValueList.Add(ScanningLightSubcommand)
                ' Convert.ToUInt16 turns True into 1 and False into 0.
                WriteValueList.Add(CShort(Convert.ToUInt16(Value)))
                mPLC.Write(ScanningLightAddress, WriteValueList.ToArray)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property
#End Region

#Region "Device Identifiers"
    ''' <summary>
    ''' Reads register 20, which Init compares with its expected device id.
    ''' </summary>
    Public ReadOnly Property DeviceId() As Integer
        Get
            Const DeviceIdAddress As Short = 20

            mMutex.WaitOne()
            Try
                Return mPLC.Read(DeviceIdAddress)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads register 21; Init compares it numerically with the minimum version.
    ''' </summary>
    Public ReadOnly Property FirmwareVersion() As Integer
        Get
            Const FirmwareVersionAddress As Short = 21

            mMutex.WaitOne()
            Try
                Return mPLC.Read(FirmwareVersionAddress)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    Public ReadOnly Property PLCType() As Integer
        Get
            Const PLCTypeAddress As Short = 25

            mMutex.WaitOne()
            Try
                Return mPLC.Read(PLCTypeAddress)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads three registers from 22 and joins them with dots. Only the second and third parts are
    ''' zero-padded: parts 5, 3, 7 give "5.03.07".
    ''' </summary>
    Public ReadOnly Property FirmwareReleaseDate As String
        Get
            Const FirmwareDateStartingAddress As Short = 22

            mMutex.WaitOne()
            Try
                Dim firmwareDateParts As Short() = mPLC.Read(FirmwareDateStartingAddress, 3)
                Return firmwareDateParts(0).ToString() & "." & firmwareDateParts(1).ToString("D2") & "." & firmwareDateParts(2).ToString("D2")
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes command 7 to the command register 0.
    ''' </summary>
    Public Sub IncrementCycleCounter()
        Const IncrementCycleCounterAddress As Short = 0
        Const IncrementCycleCounterCommand As Short = 7

        mMutex.WaitOne()
        Try
            mPLC.Write(IncrementCycleCounterAddress, IncrementCycleCounterCommand)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub


#End Region

#Region "Stage Cycle Counter"
    'NOTE: These memory locations are quite different from what is listed on the control
    '      metrology black ice (It appears there are two locations for stage cycle counting.)
    Public ReadOnly Property StageCycleCounter As StageCycleCounterInfo
        Get
            ' The reset date is read from registers 30–32 as year, month and day; the count comes
            ' from register 33.
            Const LastReSetDateAddress As Short = 30
            Const StageCyclesAddress As Short = 33

            mMutex.WaitOne()
            Try
                Dim tempResetDate As Short()
                Try
                    ' Read failures are rethrown with a prefix that names this property.
                    tempResetDate = mPLC.Read(LastReSetDateAddress, 3)
                Catch puke As Exception
                    Throw New Exception("StageCycleCounter error: " & puke.Message)
                End Try

                Dim tempCount As UInteger
                Try
                    ' The register comes back as a Short, so counts above 32767 read as negative.
                    ' Masking to the low 16 bits recovers the unsigned count.
                    tempCount = CUInt(mPLC.Read(StageCyclesAddress) And &HFFFF)
                Catch puke As Exception
                    Throw New Exception("StageCycleCounter error: " & puke.Message)
                End Try

                Dim resetDate As DateTime
                Try
                    ' DateTime throws on out-of-range parts, for example a month of 0. That case
                    ' becomes InvalidStageCycleCounterDateException, so callers can tell a bad
                    ' stored date apart from a communication error.
                    resetDate = New DateTime(tempResetDate(0), tempResetDate(1), tempResetDate(2))
                Catch puke As Exception
                    Throw New InvalidStageCycleCounterDateException
                End Try


                Return New StageCycleCounterInfo(resetDate, tempCount)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes command 9 followed by year, month and day into registers 0–3, in the same year,
    ''' month, day order that StageCycleCounter reads.
    ''' </summary>
    Public Sub ResetStageCycleCounter()
        Const ResetCycleCounterStartingAddress As Short = 0
        Const ResetCycleCounterCommand As Short = 9

        mMutex.WaitOne()
        Try
            Dim writeValueList As New List(Of Short)
            writeValueList.Add(ResetCycleCounterCommand)
            Dim writeThisDay As DateTime = Now  'This ensures that the day/month and year are all in sync!
            writeValueList.Add(CType(writeThisDay.Year, Short))
            writeValueList.Add(CType(writeThisDay.Month, Short))
            writeValueList.Add(CType(writeThisDay.Day, Short))

            mPLC.Write(ResetCycleCounterStartingAddress, writeValueList.ToArray)
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub
#End Region

#Region "Alarms, Warnings, and Status"
    ' Note: Reading these registers will CLEAR the current values.  The PolllingThread
    '       keeps track and will only raise the Alarm, Warning, or Status events if
    '       they change.

#Region "Alarm"
    ''' <summary>
    ''' Reads register 27, then sends reset command 6, which clears the warning register as well as
    ''' the alarm register.
    ''' </summary>
    Public ReadOnly Property Alarm() As Integer
        Get
            Const CurrentAlarmAddress As Short = 27
            Const ResetCurrentAlarmsAndWarningsAddress As Short = 0
            Const ResetCurrentAlarmsAndWarningsCommand As Short = 6

            mMutex.WaitOne()
            Try
                Dim RetVal As Short
                RetVal = mPLC.Read(CurrentAlarmAddress)
                'This is a bit of a hack, but the only way to reset the Alarm register is to send the
                ' reset Alarm and warning registers command.  This forces us to change the warning
                ' register too, so if we are going to reset it we really should read it first as well.
                mPLC.Write(ResetCurrentAlarmsAndWarningsAddress, ResetCurrentAlarmsAndWarningsCommand)
                Return RetVal
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property
#End Region

#Region "Warning"
    ''' <summary>
    ''' Reads register 28, then sends the same reset command. Any alarm pending at that moment is
    ''' cleared too and will not show up in a later Alarm read.
    ''' </summary>
    Public ReadOnly Property Warning() As Integer
        Get
            Const CurrentWarningAddress As Short = 28
            Const ResetCurrentAlarmsAndWarningsAddress As Short = 0
            Const ResetCurrentAlarmsAndWarningsCommand As Short = 6

            mMutex.WaitOne()
            Try
                Dim RetVal As Short = mPLC.Read(CurrentWarningAddress)
                mPLC.Write(ResetCurrentAlarmsAndWarningsAddress, ResetCurrentAlarmsAndWarningsCommand)
                Return RetVal
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property
#End Region

#Region "Status"
    ''' <summary>
    ''' Reads register 29, then sends reset command 6.
    ''' </summary>
    Public ReadOnly Property Status() As Integer
        Get
            Const CurrentStatusAddress As Short = 29
            Const ResetCurrentAlarmsAndWarningsAddress As Short = 0
            Const ResetCurrentAlarmsAndWarningsCommand As Short = 6

            mMutex.WaitOne()
            Try
                Dim RetVal As Short = mPLC.Read(CurrentStatusAddress)
                mPLC.Write(ResetCurrentAlarmsAndWarningsAddress, ResetCurrentAlarmsAndWarningsCommand)
                Return RetVal
            Finally
                mMutex.ReleaseMutex()
            End Try
        End Get
    End Property
#End Region

#Region "Get Alarms, Warnings, and Status  All at once"

    ''' <summary>
    ''' Reads registers 27–29 in one three-register read and then resets once. That way all three
    ''' words come from the same moment, and none is cleared between separate reads. mMutex is held
    ''' across both the read and the reset, so no other request can land between them. DoWork calls
    ''' this on every poll.
    ''' </summary>
    Public Function GetAlarmsWarningsAndMessages() As AlarmsWarningsAndStatus
        Const CurrentAlarmAddress As Short = 27
        Const ResetCurrentAlarmsAndWarningsAddress As Short = 0
        Const ResetCurrentAlarmsAndWarningsCommand As Short = 6

        mMutex.WaitOne()
        Try
            Dim ReadValues() As Short
            Try
                ReadValues = mPLC.Read(CurrentAlarmAddress, 3)
            Catch puke As Exception
                ' If the read fails, the reset is never sent, so the PLC's values are still there
                ' for the next poll.
                Throw New Exception("GetAlarmsWarningsAndStatus error: " & puke.Message)
            End Try
            mPLC.Write(ResetCurrentAlarmsAndWarningsAddress, ResetCurrentAlarmsAndWarningsCommand)
            ' The indexes follow the register order: 0 is the alarm (27), 1 the warning (28), 2
            ' the status (29).
            Return New AlarmsWarningsAndStatus() With {.Alarm = ReadValues(0), .Warning = ReadValues(1), .Status = ReadValues(2)}
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Function
#End Region

#End Region

#Region "Properties and Data Members"
    ''' <summary>
    ''' The only connection to the PLC; every register access in this class goes through it.
    ''' </summary>
    Private mPLC As GenericMewtocolComDevice
    Private mInitialized As Boolean
    ''' <summary>
    ''' Guards every Read and Write. Because a Mutex can be re-entered by the thread that owns it,
    ''' properties can call one another while holding it.
    ''' </summary>
    Private mMutex As Mutex
    ''' <summary>
    ''' Created in the constructor and again in Shutdown; started only by Init.
    ''' </summary>
    Private mPollingThread As Thread
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Builds the device and the polling thread without touching the port; the port is opened by
    ''' Init. The thread is a background thread, so it does not keep the process alive.
    ''' </summary>
    Public Sub New()
        mMutex = New Mutex
        mPLC = New GenericMewtocolComDevice("COM1", BaudRateValue.br115200_bps, 1)
        mPollingThread = New System.Threading.Thread(AddressOf DoWork)
        mPollingThread.IsBackground = True
    End Sub
#End Region

#Region "ExceptionClasses"
    ' Add specialized exception classes such as the one below to return more useful information.
    Public Class InvalidStageCycleCounterDateException
        Inherits System.Exception
    End Class
#End Region

#Region "StructuresClassesAndEnums"
    ''' <summary>
    ''' An unchanging pair of reset date and count, returned by StageCycleCounter.
    ''' </summary>
    Public Class StageCycleCounterInfo

        Public ReadOnly Property ResetDate As DateTime
            Get
                Return mResetDate
            End Get
        End Property

        Public ReadOnly Property Count As UInteger
            Get
                Return mCount
            End Get
        End Property

        Private mResetDate As DateTime
        Private mCount As UInteger

        Public Sub New(ByVal ResetDate As DateTime, ByVal Count As UInteger)
            mResetDate = ResetDate
            mCount = Count
        End Sub


    End Class
#End Region

#Region "Previous Values for Alarms, Warnings, and Statuses"
    ''' <summary>
    ''' These start at 0, which means nothing is active, so a first poll that reads all zeros raises
    ''' no event. Only DoWork reads or writes them.
    ''' </summary>
    Dim LastAlarmValue As Integer
    Dim LastWarningValue As Integer
    Dim LastStatusValue As Integer
#End Region

End Class
