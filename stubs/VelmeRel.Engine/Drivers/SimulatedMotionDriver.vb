' Stand-in for the motion drivers of the maker's analysis engine (not served by any registry): an
' engine motion axis (fringe / grating motion, part / sample motion) over a simulated linear stage.
Imports VelmeRel.MotionSystems
Imports VelmeRel.Utility

Namespace VelmeRel.Engine.Drivers

    Public Class SimulatedMotionDriver
        Inherits IMotionDriver

        Private ReadOnly mStage As SimulatedLinearStage
        Private ReadOnly mHomeSpeed As Single_w_length
        Private mHomeFinished As Boolean = True

        Public Sub New(Name As String, Settings As StationSettings.StageSettings)
            MyBase.New(Name)
            mStage = New SimulatedLinearStage(Settings.Travel, Settings.Position)
            mHomeSpeed = Settings.Speed
            global_properties.define(PropertyName.LeadScrewLength.ToString(), Settings.Travel.ToString())
            AddHandler mStage.HomingSequenceComplete, Sub() mHomeFinished = True
            AddHandler mStage.MotionAborted, Sub() mHomeFinished = True
        End Sub

        Public Overrides ReadOnly Property Driver As IMotionSystem
            Get
                Return mStage
            End Get
        End Property

        Public Overrides Function homed() As Boolean
            Return mStage.Homed
        End Function

        Public Overrides ReadOnly Property home_finished As Boolean
            Get
                Return mHomeFinished
            End Get
        End Property

        ''' <summary>Homes to the near limit and returns to the starting position.</summary>
        Public Overrides Sub home_async()
            mHomeFinished = False
            mStage.HomeAndReturn(mHomeSpeed)
        End Sub

        Public Overrides Sub home_abort()
            mStage.AbortMotion()
            mHomeFinished = True
        End Sub

        Public Overrides ReadOnly Property near_limit_tripped As Boolean
            Get
                Return mStage.NearLimitTripped
            End Get
        End Property

        Public Overrides ReadOnly Property far_limit_tripped As Boolean
            Get
                Return mStage.FarLimitTripped
            End Get
        End Property

        Public Overrides Function abs_pos() As Single_w_length
            Return mStage.AbsolutePosition
        End Function

        Public Overrides Sub abs_pos(Position As Single_w_length, Speed As Single_w_length)
            Wait(Sub() mStage.MoveTo(Position, Speed))
        End Sub

        Public Overrides Function rel_pos() As Single_w_length
            Return mStage.RelativePosition
        End Function

        Public Overrides Sub reset_rel_pos()
            mStage.ResetRelativePositionToZero()
        End Sub

        Public Overrides Sub move_farther(Distance As Single_w_length, Speed As Single_w_length)
            Wait(Sub() mStage.MoveFarther(Distance, Speed))
        End Sub

        Public Overrides Sub move_nearer(Distance As Single_w_length, Speed As Single_w_length)
            Wait(Sub() mStage.MoveNearer(Distance, Speed))
        End Sub

        ''' <summary>The engine's moves return once the stage is there (the callers measure or unload next).</summary>
        Private Sub Wait(Move As Action)
            mStage.AsynchronousMotion = False
            Try
                Move()
            Finally
                mStage.AsynchronousMotion = True
            End Try
        End Sub

        Public Overrides Sub start_jog_farther(Speed As Single_w_length)
            mStage.FreeRunFarther(Speed)
        End Sub

        Public Overrides Sub start_jog_nearer(Speed As Single_w_length)
            mStage.FreeRunNearer(Speed)
        End Sub

        Public Overrides Sub stop_jog()
            mStage.StopFreeRun()
        End Sub

        Public Overrides Sub shutdown()
            mStage.StopMotion(False)
        End Sub

    End Class

End Namespace
