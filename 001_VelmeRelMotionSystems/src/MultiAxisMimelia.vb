' Wraps a MimeliaXMCC controller behind the IMotionSystem interface and reads all position, limit
' and motion state from axis 1. Callers run Init first, which starts the polling timer and sets
' the acceleration; ShutDown stops polling before closing the controller. Move commands convert
' lengths to motor counts and speeds through the controller and then return at once or, in
' synchronous mode, poll until motion ends or AbortMotion sets a shared flag. The polling tick
' compares each reading with the last one and turns changes into Move/Moving/Moved,
' PositionChanged and limit events, which are raised asynchronously. Homing runs on its own thread
' and reports its result only through events.
Imports System.Collections.Generic
Imports VelmeRel.Timing
Imports VelmeRel.Utility
Imports System.Threading
Imports VelmeRel.Algorithms
Imports LimitValue = VelmeRel.MotionSystems.IMotionSystem.LimitValue

''' <summary>
''' Drives the stage through a MimeliaXMCC controller. Position, limit and motion state are read
''' from axis 1. Farther moves lower the step count and nearer moves raise it, so the far limit
''' is step 0 and the near limit is LimitMax(1).
''' </summary>
Public Class MultiAxisMimelia
    Implements IMotionSystem
    ''' <summary>
    ''' Set by Init after the controller is opened; ShutDown clears it, so Init and ShutDown each
    ''' act once per cycle.
    ''' </summary>
    Protected mMimeliaController As MimeliaXMCC
    ''' <summary>
    ''' Abort request shared between AbortMotion, which may be called from another thread, and the
    ''' polling loops in the move methods and HomeSequence, which clear it once they act on it.
    ''' </summary>
    Protected mAbortMotion As Boolean
    Protected mAsynchronousMotion As Boolean
    Protected mAbortHome As Boolean
    Protected mInitialized As Boolean
    ''' <summary>
    ''' Kept only for reference; the controller receives the port in the constructor.
    ''' </summary>
    Protected mComPort As String

    Protected WithEvents myPollingTimer As HiResTimer
    ''' <summary>
    ''' Keeps timer ticks from overlapping: a tick that cannot take it at once is skipped rather
    ''' than queued.
    ''' </summary>
    Protected mPollingTimerMutex As Mutex
    Protected myDelay As StopwatchTimer
    Protected myMutex As Mutex
    ''' <summary>
    ''' Signs applied to motor counts and speeds: farther moves are negative and nearer moves
    ''' positive, which matches the far limit at step 0.
    ''' </summary>
    Protected FartherDirectionCoefficient As Integer
    Protected NearerDirectionCoefficient As Integer

    ''' <summary>
    ''' Latched by the limit monitor in the polling tick and read by FreeRunNearer and
    ''' FreeRunFarther to refuse a free run into a limit already reached.
    ''' </summary>
    Protected mFarLimitTripped As Boolean
    Protected mNearLimitTripped As Boolean
    ''' <summary>
    ''' Step count subtracted from the axis 1 position to give RelativePosition; 0 makes relative
    ''' equal to absolute.
    ''' </summary>
    Protected ZeroReferencePosition As Integer
    Protected mHomingSequenceInProgress As Boolean

    Protected mMonitorMotion As Boolean
    Protected mMonitorPosition As Boolean
    Protected mMonitorLimits As Boolean
    ''' <summary>
    ''' Edge flags for limit events: each pair lets a tripped or cleared event fire once per change
    ''' of state instead of on every tick.
    ''' </summary>
    Protected FarLimitTrippedEventRaised As Boolean
    Protected NearLimitTrippedEventRaised As Boolean
    Protected FarLimitClearedEventRaised As Boolean
    Protected NearLimitClearedEventRaised As Boolean
    ''' <summary>
    ''' IsBusy and PreviousIsBusy hold the motion state of the current and previous tick, so the
    ''' tick can tell a start, a continuing move and a stop apart.
    ''' </summary>
    Protected PreviousIsBusy As Boolean
    Protected IsBusy As Boolean
    ''' <summary>
    ''' Last position seen by the position monitor, compared with CurrentPosition to decide whether
    ''' PositionChanged fires.
    ''' </summary>
    Protected PreviousPosition As Single_w_length
    Protected CurrentPosition As Single_w_length

    Protected mHomed As Boolean
    ''' <summary>
    ''' myDelegate, myExceptionToEvent and t hold the homing thread and the wrapper that turns an
    ''' exception in HomeSequence into the ExceptionRaised event.
    ''' </summary>
    Protected myDelegate As ExceptionToEvent.mDelegate
    Protected myExceptionToEvent As ExceptionToEvent
    Protected t As Thread


    Public Sub New(ComPort As String, BaudRate As MimeliaXMCC.BaudRateValue)
        mMimeliaController = New MimeliaXMCC(ComPort, BaudRate)
        mComPort = ComPort
        ' The timer is created here but only enabled by Init, so no tick touches the controller
        ' before it is initialised.
        myPollingTimer = New HiResTimer(250)
        mPollingTimerMutex = New Mutex
        FartherDirectionCoefficient = -1
        NearerDirectionCoefficient = 1
        myDelay = New StopwatchTimer
        ' Moves return as soon as the command is sent unless a caller sets AsynchronousMotion to
        ' False.
        mAsynchronousMotion = True
        myMutex = New Mutex

    End Sub
    Public Sub Init()
        'Init zxmcc library.

        If mInitialized = False Then
            ' Polling is enabled only after the controller's Init has returned, so the first tick
            ' reads an initialised controller.
            Call mMimeliaController.Init(2, MimeliaXMCC.StageLengthValue._100mm)
            myPollingTimer.Enabled = True

            'Set cart acceleration so approach is smooth
            mMimeliaController.Acceleration = mMimeliaController.MotorAcceleration(New Single_w_length(2500, units.length.mil))


            mInitialized = True
        End If

    End Sub

    Public Property AsynchronousMotion As Boolean Implements IMotionSystem.AsynchronousMotion
        Get
            Return mAsynchronousMotion
        End Get
        Set(Value As Boolean)
            mAsynchronousMotion = Value
        End Set
    End Property


    Public Property MonitorMotion As Boolean Implements IMotionSystem.MonitorMotion
        Get
            Return mMonitorMotion
        End Get
        Set(value As Boolean)
            mMonitorMotion = value
        End Set
    End Property

    Public Property MonitorLimits As Boolean Implements IMotionSystem.MonitorLimits
        Get
            Return mMonitorLimits
        End Get
        Set(value As Boolean)
            mMonitorLimits = value
        End Set
    End Property

    Public Property MonitorPosition As Boolean Implements IMotionSystem.MonitorPosition
        Get
            Return mMonitorPosition
        End Get
        Set(value As Boolean)
            mMonitorPosition = value
        End Set
    End Property

    Public ReadOnly Property Leadscrew As Leadscrew Implements IMotionSystem.Leadscrew
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property FarLimitTripped As Boolean Implements IMotionSystem.FarLimitTripped
        Get
            ' The far limit is taken as reached when axis 1 sits exactly at step 0, so a position
            ' past it in either direction reads as not tripped.
            Return (mMimeliaController.GetPos(1) = 0)
        End Get
    End Property

    Public ReadOnly Property NearLimitTripped As Boolean Implements IMotionSystem.NearLimitTripped
        Get
            ' The near limit is the axis 1 maximum step count reported by the controller, compared
            ' by exact equality.
            Return (mMimeliaController.GetPos(1) = mMimeliaController.LimitMax(1))
        End Get
    End Property

    Public ReadOnly Property IsResponding As Boolean Implements IMotionSystem.IsResponding
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property IsMoving As Boolean Implements IMotionSystem.IsMoving
        Get
            ' Only the BUSY status counts as moving here, whereas the polling tick treats any
            ' nonzero status as busy.
            IsMoving = (mMimeliaController.Status = MimeliaXMCC.StatusValue.BUSY)
        End Get
    End Property

    Public ReadOnly Property AbsolutePosition As Single_w_length Implements IMotionSystem.AbsolutePosition
        Get
            ' Absolute position is the controller's distance for the raw axis 1 step count, so the
            ' far limit (step 0) is absolute zero.
            Return New Single_w_length(mMimeliaController.Distance(mMimeliaController.GetPos(1)))
        End Get
    End Property

    Public ReadOnly Property StepPosition As Integer Implements IMotionSystem.StepPosition
        Get
            Return mMimeliaController.GetPos(1) 'return first axis
        End Get
    End Property
    Public ReadOnly Property StepPositions As List(Of Integer) Implements IMotionSystem.StepPositions
        Get
            ' Returns the controller's step count for every axis, unlike StepPosition, which
            ' returns axis 1 only.
            Return mMimeliaController.GetPos
        End Get
    End Property
    Public ReadOnly Property RelativePosition As Single_w_length Implements IMotionSystem.RelativePosition
        Get
            Dim rel_val As Integer = StepPosition 'use first axis
            ' With NearerDirectionCoefficient at 1 this is step minus zero reference: step 1200
            ' with the zero set at 1000 gives 200 steps, which Distance turns into a length;
            ' nearer positions give positive values.
            rel_val = NearerDirectionCoefficient * rel_val - ZeroReferencePosition
            Dim L As New Single_w_length(mMimeliaController.Distance(rel_val))
            Return L
        End Get
    End Property


    Public ReadOnly Property HomingSequenceInProgress As Boolean Implements IMotionSystem.HomingSequenceInProgress
        Get
            Return mHomingSequenceInProgress
        End Get
    End Property

    Public ReadOnly Property RestoringPositionAfterHomeLimit As Boolean Implements IMotionSystem.RestoringPositionAfterHomeLimit
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property Homed As Boolean Implements IMotionSystem.Homed
        Get
            Homed = mHomed
        End Get
    End Property

    Public Event Move(Position As Single_w_length) Implements IMotionSystem.Move
    Public Event Moving(Position As Single_w_length) Implements IMotionSystem.Moving
    Public Event Moved(Position As Single_w_length) Implements IMotionSystem.Moved
    Public Event LimitTripped(Limit As LimitValue) Implements IMotionSystem.LimitTripped
    Public Event LimitCleared(Limit As LimitValue) Implements IMotionSystem.LimitCleared
    Public Event HomingSequenceComplete() Implements IMotionSystem.HomingSequenceComplete
    Public Event RestoringPositionFromHomeLimit() Implements IMotionSystem.RestoringPositionFromHomeLimit
    Public Event MotionAborted() Implements IMotionSystem.MotionAborted
    Public Event ExceptionRaised(e As Exception) Implements IMotionSystem.ExceptionRaised
    Public Event PositionChanged(Position As Single_w_length) Implements IMotionSystem.PositionChanged

    Public ReadOnly Property MimeliaController As MimeliaXMCC
        Get
            Return mMimeliaController
        End Get
    End Property

    Public Sub FreeRunNearer(LengthPerSecond As Single_w_length) Implements IMotionSystem.FreeRunNearer
        ' Starting toward the near side clears the far latch, because the stage is moving away
        ' from the far limit.
        mFarLimitTripped = False
        ' A free run toward a latched limit is ignored without an error; the speed check runs only
        ' when motion is allowed.
        If Not mNearLimitTripped Then
            If LengthPerSecond.val <= 0 Then
                Throw New Exception("LengthPerSecond must have a positive value.")
            End If
            ' MoveVel gets a signed velocity: the motor speed for the requested length per second,
            ' made positive for the near direction.
            Call mMimeliaController.MoveVel(NearerDirectionCoefficient * mMimeliaController.MotorSpeed(LengthPerSecond))
        End If
    End Sub

    Public Sub FreeRunFarther(LengthPerSecond As Single_w_length) Implements IMotionSystem.FreeRunFarther
        mNearLimitTripped = False
        If Not mFarLimitTripped Then
            If LengthPerSecond.val <= 0 Then
                Throw New Exception("LengthPerSecond must have a positive value.")
            End If
            ' The farther coefficient of -1 makes the velocity negative, driving the step count
            ' down toward step 0.
            Call mMimeliaController.MoveVel(FartherDirectionCoefficient * mMimeliaController.MotorSpeed(LengthPerSecond))
        End If
    End Sub

    Public Sub ResetRelativePositionToZero() Implements IMotionSystem.ResetRelativePositionToZero
        ' Uses the current axis 1 step count, so RelativePosition reads zero right after this
        ' call.
        ZeroReferencePosition = StepPosition
    End Sub

    Public Sub SetRelativeToAbsolute() Implements IMotionSystem.SetRelativeToAbsolute
        ZeroReferencePosition = 0
    End Sub

    Public Sub Home(LengthPerSecond As Single_w_length, Limit As LimitValue, ReturnDistance As Single_w_length, OriginOffset As Integer) Implements IMotionSystem.Home
        ' Set before the thread starts so a caller that checks HomingSequenceInProgress right
        ' after Home sees it as True.
        mHomingSequenceInProgress = True
        ' A stale abort from an earlier move would otherwise stop the new homing sequence at its
        ' first poll.
        mAbortMotion = False
        myDelegate = AddressOf HomeSequence
        myExceptionToEvent = New ExceptionToEvent(myDelegate)
        AddHandler myExceptionToEvent.ExceptionRaised, AddressOf myExceptionToEvent_ExceptionRaised
        ' Home returns at once. The outcome arrives as the HomingSequenceComplete, the
        ' MotionAborted or, when the sequence fails, the ExceptionRaised event.
        t = New Thread(New ThreadStart(AddressOf myExceptionToEvent.Execute))
        t.Start()
    End Sub

    Protected Overridable Sub HomeSequence()
        ' Restores the axis and pauses 500 ms before the approach speed is set and the home
        ' command is sent.
        mMimeliaController.AxisRestore()
        Call Thread.Sleep(500)
        mMimeliaController.LimitApproachMaxspeed = CStr(25000)
        mMimeliaController.Home()
        ' Polls every 25 ms until the controller stops; on abort the stage is stopped,
        ' MotionAborted is raised and mHomed is not set.
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
        ' After the axis stops, the axes are synchronised and the sequence waits 1.5 s before the
        ' flags are set and completion is reported.
        mMimeliaController.SyncAxes(True)
        Thread.Sleep(1500)
        mHomingSequenceInProgress = False
        mHomed = True
        mAbortHome = False
        mHomingSequenceInProgress = False
        mAbortMotion = False

        RaiseHomingSequenceCompleteEvent()
    End Sub

    Public Sub MoveTo(AbsolutePosition As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveTo
        ' Absolute positions are measured from the far limit at step 0, so negative values lie
        ' beyond it and are refused.
        If AbsolutePosition.val < 0 Then
            Throw New Exception("AbsolutePosition cannot be less than zero.")
        End If
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        ' Cleared before the command so that only an abort requested during this move stops it.
        mAbortMotion = False
        ' Both the target length and the speed are converted by the controller, then sent as an
        ' absolute move in motor counts.
        Call mMimeliaController.MoveAbs(mMimeliaController.MotorCounts(AbsolutePosition), mMimeliaController.MotorSpeed(LengthPerSecond))
        ' In asynchronous mode the method returns right after the command, and the abort flag is
        ' not read for this move.
        If mAsynchronousMotion = True Then Exit Sub
        ' Synchronous mode blocks the caller, polling every 25 ms; AbortMotion from another thread
        ' stops the stage and raises MotionAborted.
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub MoveToStep(MotorStep As Integer, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToStep
        ' The step count runs from 0 at the far limit upward, so negative steps are refused; the
        ' step is sent without conversion.
        If MotorStep < 0 Then
            Throw New Exception("MotorStep cannot be less than zero.")
        End If
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        mAbortMotion = False
        Call mMimeliaController.MoveAbs(MotorStep, mMimeliaController.MotorSpeed(LengthPerSecond))
        If mAsynchronousMotion = True Then Exit Sub
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub MoveNearer(Distance As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveNearer
        If Distance.val <= 0 Then
            Throw New Exception("Distance must have a positive value.")
        End If
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        mAbortMotion = False
        ' The distance is converted to counts and signed for the near side: if MotorCounts returns
        ' 400, MoveRel receives +400, raising the step count.
        Call mMimeliaController.MoveRel(NearerDirectionCoefficient * mMimeliaController.MotorCounts(Distance), mMimeliaController.MotorSpeed(LengthPerSecond))
        If mAsynchronousMotion = True Then Exit Sub
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub MoveFarther(Distance As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveFarther
        If Distance.val <= 0 Then
            Throw New Exception("Distance must have a positive value.")
        End If
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        mAbortMotion = False
        ' The same conversion with the -1 farther coefficient: 400 counts become MoveRel(-400),
        ' lowering the step count toward the far limit.
        Call mMimeliaController.MoveRel(FartherDirectionCoefficient * mMimeliaController.MotorCounts(Distance), mMimeliaController.MotorSpeed(LengthPerSecond))
        If mAsynchronousMotion = True Then Exit Sub
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub StopFreeRun() Implements IMotionSystem.StopFreeRun
        ' Stops the controller directly, without setting the abort flag or raising MotionAborted.
        Call mMimeliaController.Stopp()
    End Sub

    Public Sub MoveToFarLimit(LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToFarLimit
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        mAbortMotion = False
        ' Step 0 is the far limit, so the far limit is reached with an absolute move to 0.
        Call mMimeliaController.MoveAbs(0, mMimeliaController.MotorSpeed(LengthPerSecond))
        If mAsynchronousMotion = True Then Exit Sub
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub MoveToNearLimit(LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToNearLimit
        If LengthPerSecond.val <= 0 Then
            Throw New Exception("LengthPerSecond must have a positive value.")
        End If
        mAbortMotion = False
        ' The near limit is reached with an absolute move to the controller's axis 1 maximum step
        ' count.
        Call mMimeliaController.MoveAbs(mMimeliaController.LimitMax(1), mMimeliaController.MotorSpeed(LengthPerSecond))
        If mAsynchronousMotion = True Then Exit Sub
        While IsMoving
            If mAbortMotion = True Then
                Call mMimeliaController.Stopp()
                mAbortMotion = False
                mAbortHome = True
                RaiseMotionAbortedEvent()
                Exit Sub
            Else
                Call Thread.Sleep(25)
            End If
        End While
    End Sub

    Public Sub ShutDown()
        If mInitialized Then
            ' Polling stops first, then five timer intervals are waited so a tick already running
            ' can finish before the controller it reads is shut down.
            myPollingTimer.Enabled = False
            myDelay.Wait(myPollingTimer.Interval * 5, False)
            mMimeliaController.ShutDown()
            mInitialized = False
        End If
    End Sub

    Protected Overridable Sub myPollingTimer_Tick() Handles myPollingTimer.Tick
        ' WaitOne with a zero timeout returns False at once if another tick holds the mutex, so
        ' that tick is skipped; ReleaseMutex in Finally runs only after the mutex was taken.
        If Not mPollingTimerMutex.WaitOne(0, False) Then Exit Sub
        Try

            If mMonitorMotion Then
                ' IsBusy is updated only while motion monitoring is on; with it off, the position
                ' monitor below keeps using the last value, which starts as False.
                IsBusy = (CInt(mMimeliaController.Status()) <> 0)
                ' Busy after idle raises Move, busy after busy raises Moving, and idle after busy
                ' raises Moved; idle after idle raises nothing.
                If IsBusy Then
                    If Not PreviousIsBusy Then
                        RaiseMoveEvent(AbsolutePosition)
                    Else
                        RaiseMovingEvent(AbsolutePosition)
                    End If
                    PreviousIsBusy = True
                Else
                    If PreviousIsBusy Then
                        RaiseMovedEvent(AbsolutePosition)
                        PreviousIsBusy = False
                    End If
                End If
            End If

            If mMonitorPosition Then
                ' Position is sampled only while idle, so PositionChanged reports resting
                ' positions rather than each step during a move.
                If Not IsBusy Then
                    CurrentPosition = AbsolutePosition
                    If Not CurrentPosition.Equals(PreviousPosition) Then
                        RaisePositionChangedEvent(CurrentPosition)
                    End If
                    PreviousPosition = CurrentPosition
                End If
            End If

            If mMonitorLimits Then

                ' Both limits are read before either is handled, so a single tick works from one
                ' set of readings.
                Dim myFarLimitTripped As Boolean = FarLimitTripped
                Dim myNearLimitTripped As Boolean = NearLimitTripped

                ' Because both edge flags start False, the first tick with limit monitoring on
                ' raises one event per limit: tripped if the stage sits on it, cleared otherwise.
                If myFarLimitTripped Then
                    FarLimitClearedEventRaised = False  'reset this flag so far limit cleared event cann be raised the next time.
                    If Not FarLimitTrippedEventRaised Then
                        FarLimitTrippedEventRaised = True
                        RaiseLimitTrippedEvent(LimitValue.FarLimit)
                        ' The latch is updated only on a change of state, together with the event,
                        ' and is what FreeRunNearer and FreeRunFarther consult.
                        mFarLimitTripped = True
                    End If
                Else
                    FarLimitTrippedEventRaised = False  'reset this flag so far limit tripped event cann be raised the next time.
                    If Not FarLimitClearedEventRaised Then
                        FarLimitClearedEventRaised = True
                        RaiseLimitClearedEvent(LimitValue.FarLimit)
                        mFarLimitTripped = False
                    End If
                End If
                If myNearLimitTripped Then
                    NearLimitClearedEventRaised = False  'reset this flag so near limit cleared event cann be raised the next time.
                    If Not NearLimitTrippedEventRaised Then
                        NearLimitTrippedEventRaised = True
                        RaiseLimitTrippedEvent(LimitValue.NearLimit)
                        mNearLimitTripped = True
                    End If
                Else
                    NearLimitTrippedEventRaised = False  'reset this flag so near limit tripped event cann be raised the next time.
                    If Not NearLimitClearedEventRaised Then
                        NearLimitClearedEventRaised = True
                        RaiseLimitClearedEvent(LimitValue.NearLimit)
                        mNearLimitTripped = False
                    End If
                End If
            End If


        Catch ex As Exception
            ' Any exception in a tick is logged and swallowed, so polling goes on with the next
            ' tick.
            LogFile.error("DualAxisMimelia", "Exception in myPollingTimer_Tick: " & ex.Message)
        Finally
            mPollingTimerMutex.ReleaseMutex()
        End Try

    End Sub
    Public Sub AbortMotion() Implements IMotionSystem.AbortMotion
        ' Only sets the flag; it takes effect at the next 25 ms poll of a synchronous move or of
        ' the homing sequence.
        mAbortMotion = True
    End Sub
    Protected Sub RaiseMotionAbortedEvent()
        ' MotionAbortedEvent is the backing delegate field VB declares for the MotionAborted
        ' event; Nothing is passed because the event has no arguments.
        Call Misc.AsynchronousEventRaiser(MotionAbortedEvent, Nothing)
    End Sub
    Protected Sub RaiseMoveEvent(Position As Single_w_length)
        ' The position is passed in an object array matching the event's single parameter and
        ' handed to Misc.AsynchronousEventRaiser.
        Call Misc.AsynchronousEventRaiser(MoveEvent, New Object() {Position})
    End Sub
    Protected Sub RaiseMovingEvent(Position As Single_w_length)
        Call Misc.AsynchronousEventRaiser(MovingEvent, New Object() {Position})
    End Sub
    Protected Sub RaiseMovedEvent(Position As Single_w_length)
        Call Misc.AsynchronousEventRaiser(MovedEvent, New Object() {Position})
    End Sub
    Protected Sub RaisePositionChangedEvent(Position As Single_w_length)
        Call Misc.AsynchronousEventRaiser(PositionChangedEvent, New Object() {Position})
    End Sub
    Protected Sub RaiseLimitTrippedEvent(Limit As LimitValue)
        Call Misc.AsynchronousEventRaiser(LimitTrippedEvent, New Object() {Limit})
    End Sub
    Protected Sub RaiseLimitClearedEvent(Limit As LimitValue)
        Call Misc.AsynchronousEventRaiser(LimitClearedEvent, New Object() {Limit})
    End Sub
    Private Sub myExceptionToEvent_ExceptionRaised(e As Exception)
        ' Forwards exceptions caught around HomeSequence on the homing thread to subscribers of
        ' ExceptionRaised.
        Call Misc.AsynchronousEventRaiser(ExceptionRaisedEvent, New Object() {e})
    End Sub
    Protected Sub RaiseHomingSequenceCompleteEvent()
        ' Raised only after the homing loop ends without an abort and after the synchronise delay,
        ' so subscribers see mHomed already True.
        Call Misc.AsynchronousEventRaiser(HomingSequenceCompleteEvent, Nothing)
    End Sub
End Class
