' Stand-in for the camera trigger board / DLP projector driver of the maker's analysis engine (not
' served by any registry): a simulated projector that keeps its fringe settings, uploads its
' pattern sequence in chunks (UPLOAD_* events), switches between live view, measurement and standby,
' and shows the pattern the DFP code asks for (crosshair, alignment lines).
Imports System.Threading
Imports VelmeRel.DFP
Imports VelmeRel.Utility

Namespace VelmeRel.Engine.Drivers

    Public Class SimulatedCameraTrigger
        Inherits ICameraTriggerDriver

        Public Enum ModeValue
            Idle
            LiveView
            Measurement
            Standby
        End Enum

        Private mUploading As Integer
        Private mMode As ModeValue = ModeValue.Idle
        Private mModeBeforeStandby As ModeValue = ModeValue.Idle
        Private mPattern As DFPPatterns = DFPPatterns.DisablePattern

        Public Sub New(Settings As StationSettings)
            MyBase.New("Simulated camera trigger")
            Dim p As DriverProperties = global_properties
            p.define(PropertyName.ExposureTime.ToString(), 10000)
            p.define(PropertyName.PatternColor.ToString(), DLPProjector.PatternColorEnum.TO_DRV_COLOR_WHITE.ToString())
            p.define(PropertyName.FringeShiftDirection.ToString(), DLPProjector.FringeShiftDirectionEnum.Horizontal.ToString())
            p.define(PropertyName.FringeShift2Direction.ToString(), DLPProjector.FringeShift2DirectionEnum.DefaultDirection.ToString())
            p.define(PropertyName.FringeSteps.ToString(), 4)
            p.define(PropertyName.FringeSteps1.ToString(), 4)
            p.define(PropertyName.FringeSteps2.ToString(), 4)
            p.define(PropertyName.FringeSteps3.ToString(), 0)
            p.define(PropertyName.FringeSteps4.ToString(), 0)
            p.define(PropertyName.FringePeriod.ToString(), 16)
            p.define(PropertyName.FringePeriod1.ToString(), 18)
            p.define(PropertyName.FringePeriod2.ToString(), 21)
            p.define(PropertyName.FringePeriod3.ToString(), 0)
            p.define(PropertyName.FringePeriod4.ToString(), 0)
            p.define(PropertyName.FringeShape.ToString(), DLPProjector.FringeShapeEnum.Sinusoidal.ToString())
            p.define(PropertyName.UnwrappingMethod.ToString(), DLPProjector.UnwrappingMethodEnum.MultiFrequency.ToString())
            p.define(PropertyName.StandbyDelay.ToString(), 900)
            p.define(PropertyName.VerticalLines.ToString(), 0)
            p.define(PropertyName.HorizontalLines.ToString(), 0)
            p.define(PropertyName.LineWidth.ToString(), 2)
            p.define(PropertyName.ProjectorResolutionWidth.ToString(), 1280)
            p.define(PropertyName.ProjectorResolutionHeight.ToString(), 800)
            p.define(PropertyName.VisibleWidth.ToString(), 1280)
            p.define(PropertyName.VisibleHeight.ToString(), 800)
            p.define(PropertyName.FeedbackRectangleX.ToString(), 0)
            p.define(PropertyName.FeedbackRectangleY.ToString(), 0)
            p.define(PropertyName.FeedbackRectangleWidth.ToString(), 0)
            p.define(PropertyName.FeedbackRectangleHeight.ToString(), 0)
        End Sub

        Public Overrides Property ApplyXYCalibration As Boolean
        Public Overrides Property calibration_properties As property_set
        Public Overrides Property custom_live_view_bitmap As Bitmap

        ''' <summary>What the projector is doing.</summary>
        Public ReadOnly Property Mode As ModeValue
            Get
                Return mMode
            End Get
        End Property

        ''' <summary>The pattern shown over the live view (DFPTriggerDriver.setPattern).</summary>
        Public Property Pattern As DFPPatterns
            Get
                Return mPattern
            End Get
            Set(value As DFPPatterns)
                mPattern = value
            End Set
        End Property

        Public Overrides Function isUploading() As Boolean
            Return mUploading > 0
        End Function

        ''' <summary>Uploads the pattern sequence of the current settings (one chunk per fringe step set).</summary>
        Private Sub Upload()
            Interlocked.Increment(mUploading)
            Try
                Dim chunks As New List(Of Integer)
                For Each name As PropertyName In {PropertyName.FringeSteps, PropertyName.FringeSteps1, PropertyName.FringeSteps2, PropertyName.FringeSteps3, PropertyName.FringeSteps4}
                    Dim steps As Integer = CInt(global_properties(name).val_obj)
                    If steps > 0 Then chunks.Add(steps)
                Next
                EventMgr.singleton.RaiseUPLOAD_START(New EventUploadStart(chunks.Count))
                For i As Integer = 0 To chunks.Count - 1
                    EventMgr.singleton.RaiseUPLOAD_CHUNK_START(New EventUploadChunkStart(i))
                    EventMgr.singleton.RaiseUPLOAD_CHUNK_PROGRESS(New EventUploadChunkProgress(CInt(100 * (i + 1) / chunks.Count)))
                Next
                EventMgr.singleton.RaiseUPLOAD_COMPLETE(New EventUploadComplete)
            Catch ex As Exception
                EventMgr.singleton.RaiseUPLOAD_ERROR(New EventUploadError(ex.Message))
            Finally
                Interlocked.Decrement(mUploading)
            End Try
        End Sub

        Public Overrides Sub prepareForLiveView()
            Upload()
        End Sub

        Public Overrides Sub startLiveView()
            mMode = ModeValue.LiveView
        End Sub

        Public Overrides Sub endLiveView()
            If mMode = ModeValue.LiveView Then mMode = ModeValue.Idle
        End Sub

        Public Overrides Sub prepareForMeasurement()
            Upload()
            mMode = ModeValue.Measurement
        End Sub

        Public Overrides Sub standby(Enable As Boolean)
            If Enable Then
                If mMode <> ModeValue.Standby Then mModeBeforeStandby = mMode
                mMode = ModeValue.Standby
            ElseIf mMode = ModeValue.Standby Then
                mMode = mModeBeforeStandby
            End If
        End Sub

        ''' <summary>Reconnects projector Index (after a standby): it comes back idle with its settings uploaded.</summary>
        Public Overrides Sub reconnectProjector(Index As Integer)
            mMode = ModeValue.Idle
            Upload()
        End Sub

    End Class

End Namespace
