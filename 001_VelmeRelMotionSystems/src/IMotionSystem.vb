Imports VelmeRel.Utility

''' <summary>
''' A stage that travels between a far limit and a near limit, as the program drives it: homing, moves
''' by distance, to a position or a motor step, free runs, and the events of motion, position and
''' limits that its polling raises.
''' </summary>
Public Interface IMotionSystem

    ''' <summary>The limits a system reports: the ends of travel, or the motor inputs wired to them.</summary>
    Enum LimitValue
        FarLimit
        NearLimit
        In2
        In3
    End Enum

    Property AsynchronousMotion As Boolean
    Property MonitorMotion As Boolean
    Property MonitorLimits As Boolean
    Property MonitorPosition As Boolean

    ReadOnly Property Leadscrew As Leadscrew
    ReadOnly Property FarLimitTripped As Boolean
    ReadOnly Property NearLimitTripped As Boolean
    ReadOnly Property IsResponding As Boolean
    ReadOnly Property IsMoving As Boolean
    ReadOnly Property AbsolutePosition As Single_w_length
    ReadOnly Property StepPosition As Integer
    ReadOnly Property StepPositions As List(Of Integer)
    ReadOnly Property RelativePosition As Single_w_length
    ReadOnly Property HomingSequenceInProgress As Boolean
    ReadOnly Property RestoringPositionAfterHomeLimit As Boolean
    ReadOnly Property Homed As Boolean

    Event Move(Position As Single_w_length)
    Event Moving(Position As Single_w_length)
    Event Moved(Position As Single_w_length)
    Event LimitTripped(Limit As LimitValue)
    Event LimitCleared(Limit As LimitValue)
    Event HomingSequenceComplete()
    Event RestoringPositionFromHomeLimit()
    Event MotionAborted()
    Event ExceptionRaised(e As Exception)
    Event PositionChanged(Position As Single_w_length)

    Sub FreeRunNearer(LengthPerSecond As Single_w_length)
    Sub FreeRunFarther(LengthPerSecond As Single_w_length)
    Sub ResetRelativePositionToZero()
    Sub SetRelativeToAbsolute()
    Sub Home(LengthPerSecond As Single_w_length, Limit As LimitValue, ReturnDistance As Single_w_length, OriginOffset As Integer)
    Sub MoveTo(AbsolutePosition As Single_w_length, LengthPerSecond As Single_w_length)
    Sub MoveToStep(MotorStep As Integer, LengthPerSecond As Single_w_length)
    Sub MoveNearer(Distance As Single_w_length, LengthPerSecond As Single_w_length)
    Sub MoveFarther(Distance As Single_w_length, LengthPerSecond As Single_w_length)
    Sub StopFreeRun()
    Sub MoveToFarLimit(LengthPerSecond As Single_w_length)
    Sub MoveToNearLimit(LengthPerSecond As Single_w_length)
    Sub AbortMotion()

End Interface
