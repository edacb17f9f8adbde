Option Explicit On
Option Strict On

''' <summary>
''' The DFP camera window's own modes and the delegate of its standby event; the other event
''' delegates are frmCamera's.
''' </summary>
Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

    Public Enum DfpComponent
        Camera = 0
        Projector = 1
    End Enum

    Public Enum SpecializedPartTrackingFunctionValue
        DoNothing = 0
        TrackParts = 1 << 4
        AcquireImageModel = 1 << 5
    End Enum

    Public Enum ModeValue
        Standard = 0
        AccuracyCheck = 1
        CalibrateDFP = 2
    End Enum

    Public Delegate Sub SetProjectorToStandbyEventHandler(ByVal sender As Object)

End Class
