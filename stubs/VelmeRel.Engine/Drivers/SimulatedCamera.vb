' Stand-in for the camera drivers of the maker's analysis engine (not served by any registry): a
' simulated camera (or DIC camera group) whose frames are the intensity images of the current data
' file (Datafile: an akx_phase or akx_disp file read through VelmeRel.Algorithms), scaled by the
' exposure and gain and given the noise the settings ask for. Without a data file it shows the
' fringes of a flat part under the grating.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Engine.Drivers

    Public Class SimulatedCamera
        Inherits ICameraDriver

        ' The exposure the data file's frames were taken with (µs); other exposures scale them.
        Public Const ReferenceShutterSpeed As Single = 10000.0F
        Public Const MinimumShutterSpeed As Single = 20.0F
        Public Const MaximumShutterSpeed As Single = 20000.0F

        Private ReadOnly mSettings As StationSettings
        Private ReadOnly mLock As New Object
        Private ReadOnly mRandom As New Random()
        Private mResolution As Size
        Private mForcedResolution As Size               ' set by the settings or the resolution setter: frames are resampled to it
        Private mCameraCount As Integer
        Private mLoadedDatafile As String
        Private mBaseFrames As New List(Of UShort())    ' one per camera, 12-bit values, at mResolution
        Private mFringeModel As FringeModel             ' the phase-shifting model of the fringes (Nothing: frames are fixed)
        Private mReferenceHeightMils As Double          ' the grating height at which the model shows the file's first frame
        Private mRegionOfInterest As NormalizedRectangleWithShapeList
        Private mGrabThread As Thread
        Private mGrabStop As Boolean
        Private mPaused As Boolean
        Private mTargets As List(Of IntPtr)
        Private mRowStride As Integer
        Private mDesiredFrameRate As Single = 10.0F

        Public Sub New(Settings As StationSettings)
            MyBase.New("Simulated camera")
            mSettings = Settings
            mCameraCount = If(IsDicStation(Settings.Equipment), If(Settings.DICCameraGroup = DICCameraGroupEnum.All, 4, 2), 1)
            Dim p As DriverProperties = global_properties
            p.define(PropertyName.ShutterSpeed.ToString(), 50.0F)
            If mCameraCount = 4 Then p.define(PropertyName.ShutterSpeed2.ToString(), 50.0F)
            p.define(PropertyName.Gain.ToString(), 0.0F)
            p.define(PropertyName.AbsoluteExposureTime.ToString(), ReferenceShutterSpeed)
            p.define(PropertyName.AbsoluteExposureTimeMin.ToString(), MinimumShutterSpeed)
            p.define(PropertyName.AbsoluteExposureTimeMax.ToString(), MaximumShutterSpeed)
            p.define(PropertyName.Datafile.ToString(), Settings.CameraDatafile)
            p.define(PropertyName.ROI.ToString(), "")
            p.define(PropertyName.FringeValue.ToString(), 0.0F)
            p.define(PropertyName.PhaseAmplitudeThreshold.ToString(), 0.0F)
            p.define(PropertyName.SimulateNoise.ToString(), Settings.CameraNoise > 0)
            p.define(PropertyName.NoiseMagnitude.ToString(), If(Settings.CameraNoise > 0, Settings.CameraNoise, 1.0F))
            ' A property read brings the data file in first, so that ROI, FringeValue ... follow a new Datafile.
            p.BeforeAccess = Sub(name) If name <> PropertyName.Datafile.ToString() Then EnsureLoaded()
            mForcedResolution = Settings.CameraResolution
            EnsureLoaded()
        End Sub

        Friend Shared Function IsDicStation(Equipment As AnalysisEngine.Equipment_t) As Boolean
            Return Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000 OrElse Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500
        End Function

#Region "Data file"

        ''' <summary>Loads the data file named by Datafile when it changed.</summary>
        Private Sub EnsureLoaded()
            Dim filename As String = CStr(global_properties.RawItem(PropertyName.Datafile.ToString()).val_obj)
            SyncLock mLock
                If mBaseFrames.Count > 0 AndAlso String.Equals(filename, mLoadedDatafile, StringComparison.Ordinal) Then Return
                mLoadedDatafile = filename
                ' The file's frames (the flat-part fringes without a file), at the camera's one resolution for
                ' the run: the forced one, else that of the first frames loaded.
                Dim target As Size = If(mForcedResolution.IsEmpty, mResolution, mForcedResolution)
                Dim fileFrames As New List(Of UShort())
                Dim size As Size
                If Not String.IsNullOrWhiteSpace(filename) AndAlso IO.File.Exists(filename) Then
                    Dim file As SimulatedDataFile = SimulatedDataFile.Open(filename)
                    size = file.Size
                    For i As Integer = 0 To file.FrameCount - 1
                        fileFrames.Add(file.Frame(i))
                    Next
                    ' The file's region of interest as "x,y,w,h" in the camera's pixels.
                    Dim roi As Rectangle = If(target.IsEmpty, file.Roi, New NormalizedRectangle(file.Roi, size).AbsoluteRectangle(target))
                    global_properties.RawItem(PropertyName.ROI.ToString()).set(String.Join(",", roi.X, roi.Y, roi.Width, roi.Height))
                    global_properties.RawItem(PropertyName.FringeValue.ToString()).set(file.FringeValue)
                    global_properties.RawItem(PropertyName.PhaseAmplitudeThreshold.ToString()).set(file.PhaseAmplitudeThreshold)
                    CurrentData = If(mCameraCount = 1, file, Nothing)
                Else
                    size = If(target.IsEmpty, New Size(640, 480), target)
                    For i As Integer = 0 To mCameraCount - 1
                        fileFrames.Add(SimulatedDataFile.FlatPartFringes(size, i))
                    Next
                    CurrentData = Nothing
                End If
                If Not target.IsEmpty AndAlso target <> size Then
                    Dim from As Size = size
                    fileFrames = fileFrames.Select(Function(f) SimulatedDataFile.Resample(f, from, target)).ToList()
                    size = target
                End If
                mResolution = size
                mBaseFrames = Enumerable.Range(0, mCameraCount).Select(Function(i) fileFrames(Math.Min(i, fileFrames.Count - 1))).ToList()
                If mCameraCount <> 1 Then
                    mFringeModel = Nothing
                ElseIf CurrentData Is Nothing Then
                    mFringeModel = FringeModel.FlatPart(size)
                Else
                    mFringeModel = FringeModel.FromFrames(fileFrames, size)
                End If
                mReferenceHeightMils = GratingHeightMils()
            End SyncLock
        End Sub

        ''' <summary>The height of the grating (fringe motion) in mils, 0 without one.</summary>
        Private Shared Function GratingHeightMils() As Double
            Dim fringe As IMotionDriver = DriverMgr.singleton.FringeMotionIfStarted()
            Return If(fringe Is Nothing, 0, fringe.abs_pos().val_as(units.length.mil()))
        End Function

        ''' <summary>
        ''' The fringe height of the simulated optics (mils): the Camera FringeHeight setting, else the
        ''' data file's fringe value, else 10 mils. Moving the grating by this height shifts the fringes
        ''' by one whole fringe.
        ''' </summary>
        Public ReadOnly Property TrueFringeHeightMils As Double
            Get
                If mSettings.CameraFringeHeight IsNot Nothing Then Return mSettings.CameraFringeHeight.val_as(units.length.mil())
                If CurrentData IsNot Nothing AndAlso CurrentData.FringeValue > 0 Then Return CurrentData.FringeValue
                Return 10.0
            End Get
        End Property

        ''' <summary>The data file the frames come from (Nothing: the flat-part fringes, or a DIC group, measured from its frames).</summary>
        Friend Property CurrentData As SimulatedDataFile

#End Region

        Public Overrides Property resolution As Size
            Get
                EnsureLoaded()
                Return mResolution
            End Get
            Set(value As Size)
                If value.Width <= 0 OrElse value.Height <= 0 Then Throw New ArgumentException("Invalid camera resolution.")
                SyncLock mLock
                    mForcedResolution = value
                    mLoadedDatafile = Nothing
                End SyncLock
                EnsureLoaded()
            End Set
        End Property

        Public Overrides ReadOnly Property Model As String
            Get
                Return mSettings.CameraModel
            End Get
        End Property

        Public Overrides ReadOnly Property DICCameraGroup As DICCameraGroupEnum
            Get
                Return mSettings.DICCameraGroup
            End Get
        End Property

        ''' <summary>The number of cameras grabbed together (DIC: 2 or 4).</summary>
        Public ReadOnly Property CameraCount As Integer
            Get
                Return mCameraCount
            End Get
        End Property

        Public Overrides Property RegionOfInterest As NormalizedRectangleWithShapeList
            Get
                Return mRegionOfInterest
            End Get
            Set(value As NormalizedRectangleWithShapeList)
                mRegionOfInterest = value
            End Set
        End Property

        Public Overrides ReadOnly Property GrabbingContinuously As Boolean
            Get
                Return mGrabThread IsNot Nothing AndAlso Not mPaused
            End Get
        End Property

        Public Overrides Property DesiredFrameRate As Single
            Get
                Return mDesiredFrameRate
            End Get
            Set(value As Single)
                mDesiredFrameRate = Math.Max(0.5F, Math.Min(value, MaxFrameRate))
            End Set
        End Property

        ''' <summary>The frame rate the exposure allows.</summary>
        Public Overrides ReadOnly Property MaxFrameRate As Single
            Get
                Return CSng(Math.Min(30.0, 1000000.0 / Math.Max(1.0F, ShutterSpeed(0))))
            End Get
        End Property

        Public Overrides ReadOnly Property MaxFrameRate2 As Single
            Get
                Return CSng(Math.Min(30.0, 1000000.0 / Math.Max(1.0F, ShutterSpeed(2))))
            End Get
        End Property

        Public Overrides Property ShowSaturatedPixels As Boolean
        Public Overrides Property ShowDarkPixels As Boolean
        Public Overrides Property Overlay As Object
        Public Overrides Property OverlayEnabled As Boolean
        Public Overrides Property ApplyCameraCalibration As Boolean
        Public Overrides Property ApplyXYCalibration As Boolean
        Public Overrides Property XYCalibration As XYCalibration

        ''' <summary>
        ''' The exposure (µs) of a camera. ShutterSpeed (ShutterSpeed2 for the front/back pair of a
        ''' 4-camera group) is the percent of the exposure range AbsoluteExposureTimeMin..Max, as the
        ''' program's camera control writes it; 50 % is about the exposure the data file was taken with.
        ''' </summary>
        Private Function ShutterSpeed(Camera As Integer) As Single
            Dim name As String = If(Camera >= 2 AndAlso global_properties.exists(PropertyName.ShutterSpeed2.ToString()), PropertyName.ShutterSpeed2.ToString(), PropertyName.ShutterSpeed.ToString())
            Dim percent As Single = Math.Max(0.0F, Math.Min(100.0F, CSng(global_properties.RawItem(name).val_obj)))
            Return MinimumShutterSpeed + percent / 100.0F * (MaximumShutterSpeed - MinimumShutterSpeed)
        End Function

        ''' <summary>
        ''' One frame of Camera as 12-bit values: the data scaled by exposure and gain, with noise; the
        ''' projector's pattern Shift radians on and Density times as fine (FringeModel.Frame).
        ''' </summary>
        Friend Function Frame(Camera As Integer, Optional Shift As Double = 0, Optional Density As Double = 1) As UShort()
            EnsureLoaded()
            Dim source As UShort()
            SyncLock mLock
                If mFringeModel IsNot Nothing Then
                    source = mFringeModel.Frame(2 * Math.PI * (GratingHeightMils() - mReferenceHeightMils) / TrueFringeHeightMils + Shift, Density)
                Else
                    source = mBaseFrames(Math.Min(Camera, mBaseFrames.Count - 1))
                End If
            End SyncLock
            Dim gainDb As Single = CSng(global_properties.RawItem(PropertyName.Gain.ToString()).val_obj)
            Dim scale As Double = ShutterSpeed(Camera) / ReferenceShutterSpeed * Math.Pow(10, gainDb / 20.0)
            Dim noisy As Boolean = CBool(global_properties.RawItem(PropertyName.SimulateNoise.ToString()).val_obj)
            Dim sigma As Double = If(noisy, CDbl(global_properties.RawItem(PropertyName.NoiseMagnitude.ToString()).val_obj) * 4.0, 0.0)
            Dim result(source.Length - 1) As UShort
            SyncLock mRandom
                For i As Integer = 0 To source.Length - 1
                    Dim v As Double = source(i) * scale
                    If sigma > 0 Then v += sigma * Gaussian()
                    result(i) = CUShort(Math.Max(0, Math.Min(4095, Math.Round(v))))
                Next
            End SyncLock
            Return result
        End Function

        Private Function Gaussian() As Double
            Dim u1 As Double = 1.0 - mRandom.NextDouble()
            Dim u2 As Double = mRandom.NextDouble()
            Return Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Cos(2.0 * Math.PI * u2)
        End Function

        Public Overrides Function grab() As List(Of Intensity16)
            Dim frames As New List(Of Intensity16)
            For i As Integer = 0 To mCameraCount - 1
                frames.Add(SimulatedDataFile.ToIntensity(Frame(i), mResolution))
            Next
            Return frames
        End Function

        ''' <summary>
        ''' Grabs frames at DesiredFrameRate on a worker thread into PixelData (one buffer, or a list of
        ''' one per camera) of RowStride bytes per row; the format (8, 16, 24 or 32 bits a pixel) is
        ''' taken from RowStride. Each frame raises CAMERA_IMAGE.
        ''' </summary>
        Public Overrides Sub grabContinuous(PixelData As Object, RowStride As Integer, PixelFormat As Object)
            halt()
            Dim targets As New List(Of IntPtr)
            If TypeOf PixelData Is IntPtr Then
                targets.Add(DirectCast(PixelData, IntPtr))
            Else
                For Each p As Object In DirectCast(PixelData, IEnumerable)
                    targets.Add(DirectCast(p, IntPtr))
                Next
            End If
            mTargets = targets
            mRowStride = RowStride
            mGrabStop = False
            mPaused = False
            mGrabThread = New Thread(AddressOf GrabLoop)
            mGrabThread.IsBackground = True
            mGrabThread.Name = "Simulated camera live view"
            mGrabThread.Start()
            EventMgr.singleton.RaiseCAMERA_LIVE_ON(New EventNoData)
        End Sub

        Private Sub GrabLoop()
            Do Until mGrabStop
                If Not mPaused Then
                    Try
                        For i As Integer = 0 To mTargets.Count - 1
                            WriteFrame(Frame(i), mTargets(i))
                        Next
                        EventMgr.singleton.RaiseCAMERA_IMAGE(New EventCameraImage)
                    Catch ex As Exception
                        VelmeRel.Algorithms.LogFile.error("SimulatedCamera", "Live view: " & ex.Message)
                    End Try
                End If
                Thread.Sleep(CInt(1000 / Math.Max(0.5F, mDesiredFrameRate)))
            Loop
        End Sub

        ''' <summary>Writes a 12-bit frame into a pixel buffer of mRowStride bytes per row.</summary>
        Private Sub WriteFrame(Pixels As UShort(), Target As IntPtr)
            Dim w As Integer = mResolution.Width, h As Integer = mResolution.Height
            Dim bytesPerPixel As Integer = Math.Max(1, Math.Min(4, mRowStride \ w))
            Dim row(mRowStride - 1) As Byte
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim v As UShort = Pixels(y * w + x)
                    Dim b As Byte = CByte(v >> 4)
                    Dim o As Integer = x * bytesPerPixel
                    Select Case bytesPerPixel
                        Case 1
                            row(o) = b
                        Case 2
                            Dim v16 As Integer = v << 4
                            row(o) = CByte(v16 And &HFF)
                            row(o + 1) = CByte(v16 >> 8)
                        Case Else
                            Dim color As Color = PixelColor(v, b)
                            row(o) = color.B
                            row(o + 1) = color.G
                            row(o + 2) = color.R
                            If bytesPerPixel = 4 Then row(o + 3) = 255
                    End Select
                Next
                Marshal.Copy(row, 0, Target + y * mRowStride, mRowStride)
            Next
        End Sub

        ''' <summary>Saturated pixels red and dark ones blue when asked, else grey.</summary>
        Private Function PixelColor(Value As UShort, Grey As Byte) As Color
            If ShowSaturatedPixels AndAlso Value >= 4095 Then Return Color.Red
            If ShowDarkPixels AndAlso Value = 0 Then Return Color.Blue
            Return Color.FromArgb(Grey, Grey, Grey)
        End Function

        Public Overrides Sub halt()
            Dim t As Thread = mGrabThread
            If t Is Nothing Then Return
            mGrabStop = True
            If t IsNot Thread.CurrentThread Then t.Join(2000)
            mGrabThread = Nothing
            EventMgr.singleton.RaiseCAMERA_LIVE_OFF(New EventNoData)
        End Sub

        Public Overrides Sub pause()
            mPaused = True
        End Sub

        Public Overrides Sub [resume]()
            mPaused = False
        End Sub

        Public Overrides Sub shutdown()
            halt()
        End Sub

    End Class

End Namespace
