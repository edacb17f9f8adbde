' Stand-in for the maker's VelmeRel.DFP projector library (not served by any registry): the DLP
' projector's setting values (held by name in the trigger driver's settings), and in the engine's
' drivers the pattern generator that shows a fixed pattern (crosshair) on the projector.

Namespace VelmeRel.DFP

    Public Class DLPProjector

        Public Enum PatternColorEnum
            TO_DRV_COLOR_WHITE
            TO_DRV_COLOR_RED
            TO_DRV_COLOR_GREEN
            TO_DRV_COLOR_BLUE
        End Enum

        Public Enum FringeShiftDirectionEnum
            Horizontal
            Vertical
        End Enum

        ''' <summary>The direction of the second fringe set: the driver's default, or both directions.</summary>
        Public Enum FringeShift2DirectionEnum
            DefaultDirection
            Both
        End Enum

        Public Enum FringeShapeEnum
            Sinusoidal
            Binary
            Graycode
        End Enum

        Public Enum UnwrappingMethodEnum
            MultiFrequency
            Graycode
            Spatial
        End Enum

    End Class

End Namespace

Namespace VelmeRel.Engine.Drivers

    ''' <summary>The fixed patterns the projector can show instead of fringes.</summary>
    Public Enum DFPPatterns
        DisablePattern
        CrosshairPattern
        AlignmentGridPattern
    End Enum

    ''' <summary>Shows a fixed pattern through a camera trigger driver.</summary>
    Public Class DFPTriggerDriver

        Private ReadOnly mDriver As ICameraTriggerDriver

        Public Sub New(Driver As ICameraTriggerDriver)
            If Driver Is Nothing Then Throw New ArgumentNullException(NameOf(Driver))
            mDriver = Driver
        End Sub

        Public Sub setPattern(Pattern As DFPPatterns)
            Dim simulated As SimulatedCameraTrigger = TryCast(mDriver, SimulatedCameraTrigger)
            If simulated Is Nothing Then Throw New NotSupportedException("The trigger driver " & mDriver.name & " shows no patterns.")
            simulated.Pattern = Pattern
        End Sub

    End Class

End Namespace
