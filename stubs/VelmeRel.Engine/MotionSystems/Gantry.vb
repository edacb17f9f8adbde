' Stand-in for the maker's gantry motion system (VelmeRel.MotionSystems.Gantry, not served by any
' registry): only the state of the lift pins that part-handling stages report, which the program
' compares with the ISM PLC's pin state (Down = pins retracted = 0, Up = extended = 1).
Namespace VelmeRel.MotionSystems

    Public Class Gantry

        Public Enum pin_state_t
            Down = 0
            Up = 1
            Unknown = 2
        End Enum

    End Class

End Namespace
