' Stand-in for the camera trigger board / DLP projector driver of the maker's analysis engine (not
' served by any registry): a simulated projector that keeps its fringe settings, uploads its
' pattern sequence in chunks (UPLOAD_* events), switches between live view, measurement and standby,
' and shows the pattern the DFP code asks for (crosshair, alignment lines). On a DFP station an
' acquisition is the projector's sequence on the simulated camera, and the part's heights follow the
' station's Z stage (its Misumi stage).
Imports System.Threading
Imports VelmeRel.Algorithms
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
        Private ReadOnly mDfpStation As Boolean

        Public Sub New(Settings As StationSettings)
            MyBase.New("Simulated camera trigger")
            mDfpStation = Settings.Equipment.ToString().ToLowerInvariant().Contains("dfp")
            ' The irises of the DFP lenses go into the metadata of every measurement (0: no lens controller).
            ' The projector's rotary mount <Device Type="MimeliaRotaryStage" Port="COM5" Serial="4242"/>
            ' is a Mimelia X-RST120AK-03 on its port (COM5 and up: the Mimelia search skips COM1 to COM4).
            If mDfpStation Then
                For Each d As StationSettings.DeviceSettings In Settings.DevicesOfType("MimeliaRotaryStage")
                    VelmeRel.PortIO.SimulatedPorts.Attach(d.Attribute("Port"), Mimelia.Motion.Simulation.SimulatedDevice.RotaryStage(Long.Parse(d.Attribute("Serial", "1"))))
                Next
                ConfigMgr.singleton.acquisition_info.define(AcquisitionInfo.PropertyName.CameraLensIris.ToString(), "0")
                ConfigMgr.singleton.acquisition_info.define(AcquisitionInfo.PropertyName.DfpProjectorLensIris.ToString(), "0")
            End If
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
            p.define(PropertyName.StandbyDelay.ToString(), 10)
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

        ''' <summary>
        ''' The frames of one acquisition: on a DFP station (the board generates the patterns when
        ''' acquiring) the projector's sequence on the simulated camera: a target frame under white
        ''' light, then the phase steps of each fringe set; all of it twice when FringeShift2Direction
        ''' is Both, the XY calibration's sequence, whose target frame shows the 11 x 9 circle grid
        ''' the calibration lays on the stage. Elsewhere one grab.
        ''' </summary>
        Friend Function Grab(Camera As ICameraDriver) As List(Of Intensity16)
            Dim simulated As SimulatedCamera = TryCast(Camera, SimulatedCamera)
            If Not mDfpStation OrElse simulated Is Nothing Then Return Camera.grab()
            Dim size As Size = simulated.resolution
            Dim both As Boolean = global_properties(PropertyName.FringeShift2Direction).val = DLPProjector.FringeShift2DirectionEnum.Both.ToString()
            Dim basePeriod As Double = CDbl(global_properties(PropertyName.FringePeriod).val_obj)
            Dim frames As New List(Of Intensity16)
            For direction As Integer = 0 To If(both, 1, 0)
                Dim target As UShort() = simulated.Frame(0, 0, 0)
                If both Then DrawCircleGrid(target, size, New Size(11, 9))
                frames.Add(SimulatedDataFile.ToIntensity(target, size))
                frames(frames.Count - 1).fringetype = FringeType_t.target
                For s As Integer = 0 To 4
                    Dim steps As Integer = CInt(global_properties(If(s = 0, "FringeSteps", "FringeSteps" & s)).val_obj)
                    Dim period As Double = CDbl(global_properties(If(s = 0, "FringePeriod", "FringePeriod" & s)).val_obj)
                    If steps <= 0 OrElse period <= 0 Then Continue For
                    For k As Integer = 0 To steps - 1
                        frames.Add(SimulatedDataFile.ToIntensity(simulated.Frame(0, 2 * Math.PI * k / steps, basePeriod / period), size))
                        frames(frames.Count - 1).fringetype = FringeType_t.sinusoidal
                    Next
                Next
            Next
            Return frames
        End Function

        ''' <summary>Dark circles of a Layout grid over the middle 80 % of the image.</summary>
        Private Shared Sub DrawCircleGrid(Pixels As UShort(), Size As Size, Layout As Size)
            Dim spacing As Double = Math.Min(0.8 * Size.Width / (Layout.Width - 1), 0.8 * Size.Height / (Layout.Height - 1))
            Dim radius As Double = spacing / 4
            For y As Integer = 0 To Size.Height - 1
                For x As Integer = 0 To Size.Width - 1
                    Dim gx As Double = (x - Size.Width / 2.0) / spacing + (Layout.Width - 1) / 2.0
                    Dim gy As Double = (y - Size.Height / 2.0) / spacing + (Layout.Height - 1) / 2.0
                    Dim cx As Double = Math.Max(0, Math.Min(Layout.Width - 1, Math.Round(gx))), cy As Double = Math.Max(0, Math.Min(Layout.Height - 1, Math.Round(gy)))
                    If ((gx - cx) ^ 2 + (gy - cy) ^ 2) * spacing * spacing <= radius * radius Then Pixels(y * Size.Width + x) = CUShort(Pixels(y * Size.Width + x) \ 5)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Data as the projector sees it on a station with a Z stage (the Misumi stage of the DFP
        ''' station): the heights raised by the stage's travel from where Engine.xml puts it, seen at a
        ''' sensitivity that falls from 1.05 in the middle to 0.95 in the corners (what the Z calibration
        ''' takes out). Data itself elsewhere or when it has no heights.
        ''' </summary>
        Friend Shared Function OnZStage(Data As akx_phase) As akx_phase
            Dim device As SimulatedDevice = SimulatedDevice.OfType("MisumiStage").FirstOrDefault()
            If device Is Nothing Then Return Data
            Dim result As New akx_disp(Data)
            If result.disp Is Nothing Then Return Data
            Dim travel As Single = 0
            Dim known As Object = Nothing
            If device.State.TryGetValue("Stage", known) Then
                travel = DirectCast(known, VelmeRel.MotionSystems.SimulatedLinearStage).AbsolutePosition.val_as(result.disp.unit) -
                         New Single_w_length(device.Setting("Position", "50 mm")).val_as(result.disp.unit)
            End If
            Dim w As Integer = result.disp.cols, h As Integer = result.disp.rows
            For r As Integer = 0 To h - 1
                For c As Integer = 0 To w - 1
                    Dim x As Double = 2.0 * c / Math.Max(1, w - 1) - 1, y As Double = 2.0 * r / Math.Max(1, h - 1) - 1
                    result.disp(r, c) = CSng((result.disp(r, c) + travel) * (1.05 - 0.05 * (x * x + y * y)))
                Next
            Next
            Return result
        End Function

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
