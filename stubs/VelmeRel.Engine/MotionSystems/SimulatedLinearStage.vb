' Stand-in for the maker's single-axis motion systems (VelmeRel.MotionSystems stages that are not in
' 001, not served by any registry): a simulated linear stage between a near limit (position 0) and
' a far limit (its travel). Moves run over time on a worker thread at the speed asked (a move to a position never
' takes more than MaximumMoveSeconds), trip the limits at the ends of travel and raise the
' IMotionSystem events on that thread.
Imports System.Threading
Imports VelmeRel.Utility

Namespace VelmeRel.MotionSystems

    Public Class SimulatedLinearStage
        Implements IMotionSystem

        Public Const MaximumMoveSeconds As Double = 3.0
        Private Const StepMilliseconds As Integer = 20

        Private ReadOnly mLock As New Object
        Private ReadOnly mTravelUm As Double
        Private mPositionUm As Double
        Private mRelativeZeroUm As Double
        Private mMoveThread As Thread
        Private mAbort As Boolean
        Private mMoving As Boolean
        Private mHomed As Boolean
        Private mHoming As Boolean
        Private mRestoring As Boolean
        Private mFarTripped As Boolean
        Private mNearTripped As Boolean
        Private mLeadscrew As Leadscrew

        Public Event Move(Position As Single_w_length) Implements IMotionSystem.Move
        Public Event Moving(Position As Single_w_length) Implements IMotionSystem.Moving
        Public Event Moved(Position As Single_w_length) Implements IMotionSystem.Moved
        Public Event LimitTripped(Limit As IMotionSystem.LimitValue) Implements IMotionSystem.LimitTripped
        Public Event LimitCleared(Limit As IMotionSystem.LimitValue) Implements IMotionSystem.LimitCleared
        Public Event HomingSequenceComplete() Implements IMotionSystem.HomingSequenceComplete
        Public Event RestoringPositionFromHomeLimit() Implements IMotionSystem.RestoringPositionFromHomeLimit
        Public Event MotionAborted() Implements IMotionSystem.MotionAborted
        Public Event ExceptionRaised(e As Exception) Implements IMotionSystem.ExceptionRaised
        Public Event PositionChanged(Position As Single_w_length) Implements IMotionSystem.PositionChanged

        Public Sub New(Travel As Single_w_length, StartPosition As Single_w_length, Optional Leadscrew As Leadscrew = Nothing)
            mTravelUm = Travel.val_as(units.length.micron)
            mPositionUm = Math.Max(0, Math.Min(mTravelUm, StartPosition.val_as(units.length.micron)))
            mLeadscrew = Leadscrew
            UpdateLimits(False)
        End Sub

        ''' <summary>The limit inputs reported for the far and near ends (FarLimit / NearLimit, or motor inputs).</summary>
        Protected Overridable ReadOnly Property FarLimitValue As IMotionSystem.LimitValue
            Get
                Return IMotionSystem.LimitValue.FarLimit
            End Get
        End Property

        Protected Overridable ReadOnly Property NearLimitValue As IMotionSystem.LimitValue
            Get
                Return IMotionSystem.LimitValue.NearLimit
            End Get
        End Property

        Public Property AsynchronousMotion As Boolean = True Implements IMotionSystem.AsynchronousMotion
        Public Property MonitorMotion As Boolean = True Implements IMotionSystem.MonitorMotion
        Public Property MonitorLimits As Boolean = True Implements IMotionSystem.MonitorLimits
        Public Property MonitorPosition As Boolean = True Implements IMotionSystem.MonitorPosition

        Public ReadOnly Property Leadscrew As Leadscrew Implements IMotionSystem.Leadscrew
            Get
                Return mLeadscrew
            End Get
        End Property

        Public ReadOnly Property Travel As Single_w_length
            Get
                Return New Single_w_length(CSng(mTravelUm), units.length.micron)
            End Get
        End Property

        Public ReadOnly Property FarLimitTripped As Boolean Implements IMotionSystem.FarLimitTripped
            Get
                Return mFarTripped
            End Get
        End Property

        Public ReadOnly Property NearLimitTripped As Boolean Implements IMotionSystem.NearLimitTripped
            Get
                Return mNearTripped
            End Get
        End Property

        Public ReadOnly Property IsResponding As Boolean = True Implements IMotionSystem.IsResponding

        Public ReadOnly Property IsMoving As Boolean Implements IMotionSystem.IsMoving
            Get
                Return mMoving
            End Get
        End Property

        Public ReadOnly Property AbsolutePosition As Single_w_length Implements IMotionSystem.AbsolutePosition
            Get
                Return New Single_w_length(CSng(mPositionUm), units.length.micron)
            End Get
        End Property

        ''' <summary>The position in motor steps (one step a micron).</summary>
        Public ReadOnly Property StepPosition As Integer Implements IMotionSystem.StepPosition
            Get
                Return CInt(Math.Round(mPositionUm))
            End Get
        End Property

        Public ReadOnly Property StepPositions As New List(Of Integer) Implements IMotionSystem.StepPositions

        Public ReadOnly Property RelativePosition As Single_w_length Implements IMotionSystem.RelativePosition
            Get
                Return New Single_w_length(CSng(mPositionUm - mRelativeZeroUm), units.length.micron)
            End Get
        End Property

        Public ReadOnly Property HomingSequenceInProgress As Boolean Implements IMotionSystem.HomingSequenceInProgress
            Get
                Return mHoming
            End Get
        End Property

        Public ReadOnly Property RestoringPositionAfterHomeLimit As Boolean Implements IMotionSystem.RestoringPositionAfterHomeLimit
            Get
                Return mRestoring
            End Get
        End Property

        Public ReadOnly Property Homed As Boolean Implements IMotionSystem.Homed
            Get
                Return mHomed
            End Get
        End Property

        Public Sub ResetRelativePositionToZero() Implements IMotionSystem.ResetRelativePositionToZero
            mRelativeZeroUm = mPositionUm
        End Sub

        Public Sub SetRelativeToAbsolute() Implements IMotionSystem.SetRelativeToAbsolute
            mRelativeZeroUm = 0
        End Sub

        Public Sub FreeRunNearer(LengthPerSecond As Single_w_length) Implements IMotionSystem.FreeRunNearer
            StartMotion(0, Speed(LengthPerSecond), False, True)
        End Sub

        Public Sub FreeRunFarther(LengthPerSecond As Single_w_length) Implements IMotionSystem.FreeRunFarther
            StartMotion(mTravelUm, Speed(LengthPerSecond), False, True)
        End Sub

        Public Sub StopFreeRun() Implements IMotionSystem.StopFreeRun
            StopMotion(False)
        End Sub

        ''' <summary>Moves to the Limit end, then back by ReturnDistance; the stage is then homed.</summary>
        Public Sub Home(LengthPerSecond As Single_w_length, Limit As IMotionSystem.LimitValue, ReturnDistance As Single_w_length, OriginOffset As Integer) Implements IMotionSystem.Home
            Dim toFar As Boolean = (Limit = FarLimitValue OrElse Limit = IMotionSystem.LimitValue.FarLimit)
            Dim returnUm As Double = If(ReturnDistance Is Nothing, 0, ReturnDistance.val_as(units.length.micron))
            Dim v As Double = Speed(LengthPerSecond)
            BeforeMotion()
            StopMotion(False)
            mHoming = True
            mHomed = False
            Run(Sub()
                    Try
                        If Not MoveBlocking(If(toFar, mTravelUm, 0), v, True) Then Return
                        mRestoring = True
                        RaiseEvent RestoringPositionFromHomeLimit()
                        Dim back As Double = If(toFar, mTravelUm - returnUm, returnUm)
                        If Not MoveBlocking(back, v, False) Then Return
                        mRelativeZeroUm = 0
                        mHomed = True
                        RaiseEvent HomingSequenceComplete()
                    Finally
                        mHoming = False
                        mRestoring = False
                    End Try
                End Sub)
        End Sub

        ''' <summary>Homes to the near limit at Speed and returns to where the stage was.</summary>
        Public Sub HomeAndReturn(Speed As Single_w_length)
            Dim startUm As Double = mPositionUm
            Home(Speed, NearLimitValue, New Single_w_length(CSng(startUm), units.length.micron), 0)
        End Sub

        Public Sub MoveTo(AbsolutePosition As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveTo
            StartMotion(AbsolutePosition.val_as(units.length.micron), Speed(LengthPerSecond), True, False)
        End Sub

        Public Sub MoveToStep(MotorStep As Integer, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToStep
            StartMotion(MotorStep, Speed(LengthPerSecond), True, False)
        End Sub

        Public Sub MoveNearer(Distance As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveNearer
            StartMotion(mPositionUm - Distance.val_as(units.length.micron), Speed(LengthPerSecond), True, False)
        End Sub

        Public Sub MoveFarther(Distance As Single_w_length, LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveFarther
            StartMotion(mPositionUm + Distance.val_as(units.length.micron), Speed(LengthPerSecond), True, False)
        End Sub

        Public Sub MoveToFarLimit(LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToFarLimit
            StartMotion(mTravelUm, Speed(LengthPerSecond), False, True)
        End Sub

        Public Sub MoveToNearLimit(LengthPerSecond As Single_w_length) Implements IMotionSystem.MoveToNearLimit
            StartMotion(0, Speed(LengthPerSecond), False, True)
        End Sub

        Public Sub AbortMotion() Implements IMotionSystem.AbortMotion
            StopMotion(True)
        End Sub

        ''' <summary>Stops a move at once (a homing sequence too); Aborted raises MotionAborted.</summary>
        Public Sub StopMotion(Aborted As Boolean)
            Dim t As Thread
            SyncLock mLock
                t = mMoveThread
                mAbort = True
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(2000)
            SyncLock mLock
                mAbort = False
            End SyncLock
            If Aborted AndAlso t IsNot Nothing Then RaiseEvent MotionAborted()
        End Sub

        Private Shared Function Speed(LengthPerSecond As Single_w_length) As Double
            If LengthPerSecond Is Nothing Then Return 10000
            Return Math.Max(1.0, Math.Abs(LengthPerSecond.val_as(units.length.micron)))
        End Function

        ''' <summary>Starts a move to TargetUm (Moved at the end when ReportMoved; a limit trip when it reaches an end and ToLimit).</summary>
        Protected Sub StartMotion(TargetUm As Double, SpeedUm As Double, ReportMoved As Boolean, ToLimit As Boolean)
            BeforeMotion()
            StopMotion(False)
            RaiseEvent Move(New Single_w_length(CSng(TargetUm), units.length.micron))
            Run(Sub()
                    If MoveBlocking(TargetUm, SpeedUm, ToLimit) AndAlso ReportMoved AndAlso MonitorMotion Then RaiseEvent Moved(AbsolutePosition)
                End Sub)
        End Sub

        Private Sub Run(Work As Action)
            Dim t As New Thread(Sub()
                                    Try
                                        Work()
                                    Catch ex As Exception
                                        RaiseEvent ExceptionRaised(ex)
                                    Finally
                                        mMoving = False
                                    End Try
                                End Sub)
            t.IsBackground = True
            t.Name = "Simulated stage"
            SyncLock mLock
                mMoveThread = t
                mMoving = True
            End SyncLock
            t.Start()
            If Not AsynchronousMotion Then t.Join()
        End Sub

        ''' <summary>Moves step by step to TargetUm (clipped to the travel); False when aborted.</summary>
        Private Function MoveBlocking(TargetUm As Double, SpeedUm As Double, ToLimit As Boolean) As Boolean
            Dim target As Double = Math.Max(0, Math.Min(mTravelUm, TargetUm))
            Dim distance As Double = Math.Abs(target - mPositionUm)
            ' A run to a limit (a jog held down) keeps its speed: how far it gets is how long it runs.
            Dim v As Double = If(ToLimit, SpeedUm, Math.Max(SpeedUm, distance / MaximumMoveSeconds))
            Dim stepUm As Double = v * StepMilliseconds / 1000.0
            Do While Math.Abs(target - mPositionUm) > 0.0001
                If mAbort Then Return False
                Thread.Sleep(StepMilliseconds)
                Dim delta As Double = Math.Min(stepUm, Math.Abs(target - mPositionUm))
                mPositionUm += If(target > mPositionUm, delta, -delta)
                If MonitorMotion Then RaiseEvent Moving(AbsolutePosition)
                If MonitorPosition Then RaiseEvent PositionChanged(AbsolutePosition)
                OnPositionChanged()
                UpdateLimits(True)
            Loop
            Return Not mAbort
        End Function

        ''' <summary>Called before a move starts (a subclass checks its device there).</summary>
        Protected Overridable Sub BeforeMotion()
        End Sub

        ''' <summary>Called after each step of a move (for subclasses that report the position their own way).</summary>
        Protected Overridable Sub OnPositionChanged()
        End Sub

        Private Sub UpdateLimits(Report As Boolean)
            Dim far As Boolean = mPositionUm >= mTravelUm - 0.0001
            Dim near As Boolean = mPositionUm <= 0.0001
            If far <> mFarTripped Then
                mFarTripped = far
                If Report AndAlso MonitorLimits Then
                    If far Then RaiseEvent LimitTripped(FarLimitValue) Else RaiseEvent LimitCleared(FarLimitValue)
                End If
            End If
            If near <> mNearTripped Then
                mNearTripped = near
                If Report AndAlso MonitorLimits Then
                    If near Then RaiseEvent LimitTripped(NearLimitValue) Else RaiseEvent LimitCleared(NearLimitValue)
                End If
            End If
        End Sub

        ''' <summary>Sets the position at once (as after a move by hand).</summary>
        Public Sub SetPosition(Position As Single_w_length)
            StopMotion(False)
            mPositionUm = Math.Max(0, Math.Min(mTravelUm, Position.val_as(units.length.micron)))
            UpdateLimits(True)
            RaiseEvent PositionChanged(AbsolutePosition)
        End Sub

    End Class

End Namespace
