' Wraps one Basler pylon camera. Init finds and opens a device by model name, serial number or
' user-defined name, or else the first one that opens. It then sets pixel format, reversal,
' single-frame acquisition and region of interest, and caches resolution and exposure limits. Most
' members throw until Init succeeds, and ShutDown or DeviceReset returns the object to that state.
' Live view uses a 500 ms timer whose ticks grab a 32-bit frame and raise NewLiveGrab with a
' rotated or flipped copy, and a mutex keeps those grabs from overlapping direct GrabSingleFrame
' calls.
Imports System.Threading
Imports Basler.Pylon
Imports VelmeRel.Algorithms
Imports VelmeRel.Timing
Imports VelmeRel.Utility

Public Class PylonCamera

    Class NoPylonDevicesConnectedException
        Inherits Exception
        Public Sub New()

        End Sub
    End Class
    ''' <summary>
    ''' Raised by Init when no enumerated device matches the requested identifier; CameraId holds
    ''' that identifier, and the message is the default one because no text is passed to Exception.
    ''' </summary>
    Class CameraNotConnectedException
        Inherits Exception

        Private mCameraId As String
        Public ReadOnly Property CameraId As String
            Get
                Return mCameraId
            End Get
        End Property
        Public Sub New(CameraId As String)
            Me.mCameraId = CameraId
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
    ''' <summary>
    ''' Raised by Init when the requested camera is found but is opened exclusively by another
    ''' client; the text given to the constructor is kept in CameraId.
    ''' </summary>
    Class CameraNotAvailableException
        Inherits Exception

        Private mCameraId As String
        Public ReadOnly Property CameraId As String
            Get
                Return mCameraId
            End Get
        End Property
        Public Sub New(CameraId As String)
            Me.mCameraId = CameraId
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Set in Init from the DeviceType string of the camera info, and turned back into a pylon
    ''' device-type filter by DeviceReset.
    ''' </summary>
    Enum DeviceTypeValue
        GigE
        USB
        CoaXPress
    End Enum

    ''' <summary>
    ''' Raised from mTimer_Elapsed, which System.Timers.Timer calls on a thread-pool thread, so
    ''' handlers run off the UI thread except for the first frame from StartLiveView; each event
    ''' carries a fresh clone this class keeps no reference to.
    ''' </summary>
    Event NewLiveGrab(sender As Object, Image As Bitmap)

    ''' <summary>
    ''' Serializes StreamGrabber.GrabOne between timer ticks and any other caller of
    ''' GrabSingleFrame.
    ''' </summary>
    Dim mMutex As Mutex = New Mutex()    'For LiveViewCamera use only
    Dim Bitmaps As List(Of Bitmap)       'For LiveViewCamera use only
    Dim BitmapData As List(Of BitmapData)   'For LiveViewCamera use only
    Dim mTimer As Timers.Timer             'For LiveViewCamera use only
    Dim LiveBitmap As Bitmap
    Dim LiveBitmapData As BitmapData

    Dim mInitialized As Boolean
    ''' <summary>
    ''' Applied only to live-view copies; it also decides whether CameraResolution reports swapped
    ''' dimensions.
    ''' </summary>
    Dim mRotateFlip As System.Drawing.RotateFlipType
    Dim mBitDepth As Integer
    Dim mCameraResolution As Size
    Dim mMinimumExposureTime As Single
    Dim mMaximumExposureTime As Single
    Dim mColorSaturatedPixels As Boolean
    Dim mColorDarkPixels As Boolean
    Dim mCamera As Camera
    Dim mCameraInfo As ICameraInfo
    Dim mSerialNumber As String
    Dim mModel As String
    Dim mDeviceType As DeviceTypeValue
    Dim mUserDefinedName As String

    Public Sub New()
    End Sub


    ReadOnly Property CameraResolution As Size
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            ' A RotateFlipType whose name contains 90 or 270 turns the image a quarter turn, so
            ' width and height swap: a 1920 x 1200 frame with Rotate90FlipNone reports 1200 x
            ' 1920, while Rotate180FlipX keeps 1920 x 1200.
            If (mRotateFlip.ToString.Contains("90") Or mRotateFlip.ToString.Contains("270")) = True Then
                Return New Size(mCameraResolution.Height, mCameraResolution.Width)
            Else
                Return mCameraResolution
            End If
        End Get
    End Property
    Property ColorSaturatedPixels As Boolean
        Get
            Return mColorSaturatedPixels
        End Get
        Set(value As Boolean)
            mColorSaturatedPixels = value
        End Set
    End Property
    Property ColorDarkPixels As Boolean
        Get
            Return mColorDarkPixels
        End Get
        Set(value As Boolean)
            mColorDarkPixels = value
        End Set
    End Property
    ReadOnly Property MiniumExposureTime As Integer
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            ' Limits are cached by Init from the ExposureTime parameter and rounded to Integer
            ' here.
            Return CInt(mMinimumExposureTime)
        End Get
    End Property
    ReadOnly Property MaxiumExposureTime As Integer
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            Return CInt(mMaximumExposureTime)
        End Get
    End Property
    Property ExposureTime As Integer
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            ' Read from the camera on each call, not cached.
            Return CInt(mCamera.Parameters(PLCamera.ExposureTime).GetValue)
        End Get
        Set(value As Integer)
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            ' Out-of-range requests are clamped rather than rejected: with limits 20 and 1000000,
            ' a value of 5 is written as 20.
            If value < mMinimumExposureTime Then value = CInt(mMinimumExposureTime)
            If value > mMaximumExposureTime Then value = CInt(mMaximumExposureTime)
            mCamera.Parameters(PLCamera.ExposureTime).SetValue(CDbl(value))
        End Set
    End Property
    ReadOnly Property BitDepth As Integer
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            Return mBitDepth
        End Get
    End Property
    Sub Init()
        ' Defaults to 8-bit mono, the first camera that opens, the full sensor and no reversal.
        Init(False, String.Empty, Rectangle.Empty, False, False)
    End Sub
    Sub Init(SpecificCamera As String)
        If String.IsNullOrWhiteSpace(SpecificCamera) = True Then Throw New Exception("SpecificCamera cannot be null.")
        Init(False, SpecificCamera, Rectangle.Empty, False, False)
    End Sub
    Sub Init(HighBitDepth As Boolean, SpecificCamera As String, RegionOfInterest As Rectangle, ReverseX As Boolean, ReverseY As Boolean)

        ' A second call while initialized does nothing, even with different arguments; ShutDown
        ' must come first to change camera or settings.
        If mInitialized = True Then Return

        Dim Found As Boolean
        Dim lst As List(Of ICameraInfo) = CameraFinder.Enumerate

        If lst.Count = 0 Then Throw New Exception("No devices found.")

        If String.IsNullOrWhiteSpace(SpecificCamera) = False Then

            Dim ix As Integer = -1, Method As String
            ' Matching is case-insensitive and checks each device in enumeration order against
            ' model name, then serial number, then user-defined name, so the first device matching
            ' any of them wins; two cameras of one model resolve to the one listed first.
            For i = 0 To lst.Count - 1
                If SpecificCamera.ToLower = lst(i).Item(CameraInfoKey.ModelName).ToLower Then
                    Method = "Model Name"
                    ix = i : Exit For
                ElseIf SpecificCamera.ToLower = lst(i).Item(CameraInfoKey.SerialNumber).ToLower Then
                    Method = "Serial Number"
                    ix = i : Exit For
                ElseIf SpecificCamera.ToLower = lst(i).Item(CameraInfoKey.UserDefinedName).ToLower Then
                    Method = "User Defined Name"
                    ix = i : Exit For
                End If
            Next

            If ix < 0 Then Throw New CameraNotConnectedException(SpecificCamera)

            'The camera is connected and some data exists that identifies this camera
            'Try to open the camera specified.
            'There are probably instances where the open would fail
            mCameraInfo = lst(ix)
            mCamera = New Camera(mCameraInfo)
            Try
                mCamera.Open()
            Catch ex As System.Exception
                'Camera is connected but not available... maybe plugged into a USB 2.0 port
                'Or the camera is already in use.
                If ex.Message.ToLower.Contains("exclusively opened by another client") Then
                    Throw New CameraNotAvailableException("The camera with " & Method & " '" & SpecificCamera & "' is already in use.")
                ElseIf ex.Message.ToLower.Contains("usb 2.0 port") Then
                    Throw New Exception("The camera with " & Method & " '" & SpecificCamera & "' is plugged into a USB 2.0 port.")
                Else
                    Throw New Exception("Failed to open the camera with " & Method & " '" & SpecificCamera & "':" & vbLf & ex.Message)
                End If
            End Try

        Else

            ' Without an identifier, devices are tried in enumeration order and the first that
            ' opens is kept; any that throw on Open are skipped.
            For i = 0 To lst.Count - 1
                mCameraInfo = lst(i)
                mCamera = New Camera(mCameraInfo)
                Try
                    mCamera.Open()
                Catch ex As Exception
                    'Camera is connected but not available... maybe plugged into a USB 2.0 port
                    'Or the camera is already in use.
                    Continue For
                End Try
                Found = True
                Exit For
            Next
            If Found = False Then Throw New Exception("None of the connected cameras could be opened.")

        End If

        mModel = mCameraInfo.Item(CameraInfoKey.ModelName)
        mSerialNumber = mCameraInfo.Item(CameraInfoKey.SerialNumber)
        Dim dt As String = mCameraInfo.Item(CameraInfoKey.DeviceType).ToLower
        ' Select Case True takes the first substring that matches; if none does, mDeviceType keeps
        ' its previous value, which is GigE on a new instance.
        Select Case True
            Case dt.ToLower.Contains("gige") : mDeviceType = DeviceTypeValue.GigE
            Case dt.ToLower.Contains("usb") : mDeviceType = DeviceTypeValue.USB
            Case dt.ToLower.Contains("cxp") : mDeviceType = DeviceTypeValue.CoaXPress
        End Select
        ' mUserDefinedName stays Nothing when DeviceUserID is unreadable, which UserDefinedName
        ' reports as unsupported.
        If mCamera.Parameters(PLCamera.DeviceUserID).IsReadable = True Then
            mUserDefinedName = mCamera.Parameters(PLCamera.DeviceUserID).GetValue
        End If

        'Set the BitDepth to 12 if applicable... otherwise to 10 if applicable; use 8 when no high bit depth is requested.
        mBitDepth = 0
        ' Setting an unsupported pixel format throws, so each attempt is wrapped and mBitDepth
        ' stays 0 until one succeeds; the result is later passed to the BGRA conversion in
        ' GrabSingleFrame.
        If HighBitDepth = True Then
            Try
                mCamera.Parameters(PLCamera.PixelFormat).SetValue(PLCamera.PixelFormat.Mono12)
                mBitDepth = 12
            Catch ex As Exception
            End Try
            If mBitDepth = 0 Then
                Try
                    mCamera.Parameters(PLCamera.PixelFormat).SetValue(PLCamera.PixelFormat.Mono10)
                    mBitDepth = 10
                Catch ex As Exception
                End Try
            End If
            If mBitDepth = 0 Then Throw New Exception("Device does not support a high bit depth.")
        Else
            Try
                mCamera.Parameters(PLCamera.PixelFormat).SetValue(PLCamera.PixelFormat.Mono8)
                mBitDepth = 8
            Catch ex As Exception
                Throw New Exception("Device doesn't support the Mono8 pixel format.")
            End Try
        End If

        ' Read after the pixel format is set, and used by the ExposureTime setter for clamping.
        mMinimumExposureTime = CSng(mCamera.Parameters(PLCamera.ExposureTime).GetMinimum())
        mMaximumExposureTime = CSng(mCamera.Parameters(PLCamera.ExposureTime).GetMaximum())

        If mCamera.Parameters(PLCamera.ReverseX).IsWritable Then mCamera.Parameters(PLCamera.ReverseX).SetValue(ReverseX)
        If mCamera.Parameters(PLCamera.ReverseY).IsWritable Then mCamera.Parameters(PLCamera.ReverseY).SetValue(ReverseY)
        ' Single-frame acquisition matches the one-frame GrabOne calls in GrabSingleFrame.
        mCamera.Parameters(PLCamera.AcquisitionMode).SetValue(PLCamEmuCamera.AcquisitionMode.SingleFrame)

        ' The timer is created disabled; StartLiveView enables it and each 500 ms tick grabs one
        ' frame.
        mTimer = New Timers.Timer
        AddHandler mTimer.Elapsed, AddressOf mTimer_Elapsed
        mTimer.Interval = 500

        If RegionOfInterest.IsEmpty = False Then
            ' Centring is turned off so offsets can be written, and offsets are zeroed before
            ' Width and Height because the camera limits size by the current offset; a region at
            ' (100, 50) of 640 x 480 gives offsets 0, size 640 x 480, then offsets 100 and 50.
            mCamera.Parameters(PLCamera.CenterX).SetValue(False)
            mCamera.Parameters(PLCamera.CenterY).SetValue(False)
            mCamera.Parameters(PLCamera.OffsetX).SetValue(0L)
            mCamera.Parameters(PLCamera.OffsetY).SetValue(0L)
            mCamera.Parameters(PLCamera.Width).SetValue(CLng(RegionOfInterest.Width))
            mCamera.Parameters(PLCamera.Height).SetValue(CLng(RegionOfInterest.Height))
            mCamera.Parameters(PLCamera.OffsetX).SetValue(CLng(RegionOfInterest.X))
            mCamera.Parameters(PLCamera.OffsetY).SetValue(CLng(RegionOfInterest.Y))
        End If
        ' Read back from the camera rather than copied from RegionOfInterest, and kept unrotated;
        ' CameraResolution applies any swap.
        mCameraResolution = New Size(CInt(mCamera.Parameters(PLCamera.Width).GetValue), CInt(mCamera.Parameters(PLCamera.Height).GetValue))

        ' Sized to the unrotated frame in a 32-bit format, to hold the 32-bit bytes
        ' GrabSingleFrame produces for live view.
        LiveBitmap = New Bitmap(mCameraResolution.Width, mCameraResolution.Height, Imaging.PixelFormat.Format32bppArgb)
        LiveBitmapData = New BitmapData(LiveBitmap)

        ' Set last, so a failure above leaves the guarded members throwing.
        mInitialized = True
    End Sub
    Sub ShutDown()
        ' Does nothing when not initialized; afterwards Init must run again before any guarded
        ' member is used.
        If mInitialized = False Then Return
        mCamera.Close()
        mCamera.Dispose()
        mCamera = Nothing
        mInitialized = False
    End Sub
    ReadOnly Property SerialNumber As String
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            Return mSerialNumber
        End Get
    End Property
    ReadOnly Property Model As String
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            Return mModel
        End Get
    End Property
    ReadOnly Property DeviceType As DeviceTypeValue
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            Return mDeviceType
        End Get
    End Property
    ReadOnly Property UserDefinedName As String
        Get
            If mInitialized = False Then Throw New Exception("Camera not initialized.")
            If mUserDefinedName Is Nothing Then Throw New Exception("Camera does not support 'DeviceUserID'.")
            Return mUserDefinedName
        End Get
    End Property
    ''' <summary>
    ''' The name is written and the device is reset, so the object ends shut down or throws; Init
    ''' must be called again, and only then does UserDefinedName show the new value.
    ''' </summary>
    Sub SetUserDefinedName(value As String, Optional Wait As Boolean = False)
        If mInitialized = False Then Throw New Exception("Camera not initialized.")
        If mCamera.Parameters(PLCamera.DeviceUserID).IsWritable = False Then Throw New Exception("Camera does not support 'DeviceUserID'.")
        mCamera.Parameters(PLCamera.DeviceUserID).SetValue(value)
        DeviceReset(Wait)
    End Sub
    Sub DeviceReset(Wait As Boolean)
        If mInitialized = False Then Throw New Exception("Camera not initialized.")
        ' Live view is stopped first so no tick grabs from a resetting device.
        mTimer.Enabled = False
        mCamera.Parameters(PLCamera.DeviceReset).Execute()
        ' Without waiting, the connection is closed right after the reset command.
        If Wait = False Then ShutDown() : Return

        Dim DeviceTypeEnum As String
        ' Maps the cached type to a pylon device-type string so polling enumerates only devices of
        ' the same transport.
        Select Case mDeviceType
            Case DeviceTypeValue.GigE : DeviceTypeEnum = Basler.Pylon.DeviceType.GigE.ToString
            Case DeviceTypeValue.USB : DeviceTypeEnum = Basler.Pylon.DeviceType.Usb
            Case DeviceTypeValue.CoaXPress : DeviceTypeEnum = Basler.Pylon.DeviceType.BaslerGenTlCxpDeviceClass
        End Select

        Dim attempt As Integer
        ' Polls every 2 s for the same serial number to reappear: enumeration runs for attempts 0
        ' through 9, and the eleventh pass, after about 22 s of sleeping, shuts down and throws.
        ' Once the device is listed again the old connection is closed, and the caller must Init
        ' to reconnect.
        While True
            Thread.Sleep(2000)
            LogFile.info("hello", "DeviceReset Try #" & attempt + 1 & "...")
            If attempt > 9 Then ShutDown() : Throw New Exception("DeviceReset did not succeed.")
            If CameraFinder.Enumerate(DeviceTypeEnum).Where(Function(x As ICameraInfo) x.Item(CameraInfoKey.SerialNumber) = mSerialNumber).Any = True Then
                ShutDown()
                Return
            End If
            attempt += 1
        End While
    End Sub

    'LiveViewCamera only
    Property RotateFlip As System.Drawing.RotateFlipType
        Get
            Return mRotateFlip
        End Get
        Set(value As System.Drawing.RotateFlipType)
            If mTimer.Enabled = True Then Throw New Exception("RotateFlip cannot be modified while LiveView is running.")
            mRotateFlip = value
        End Set
    End Property
    'LiveViewCamera only
    Sub StartLiveView()
        If mInitialized = False Then Throw New Exception("Camera not initialized.")
        mTimer.Enabled = True
        ' Called directly so the first frame arrives at once on the caller's thread instead of
        ' after the first 500 ms interval.
        mTimer_Elapsed(mTimer, New EventArgs)
    End Sub
    'LiveViewCamera only
    Sub StopLiveView()
        mTimer.Enabled = False
        Dim sw As New StopwatchTimer
        ' Waiting one interval, 500 ms, gives a tick already in progress time to finish before the
        ' caller continues.
        sw.Wait(CInt(mTimer.Interval), False)
    End Sub
    Private Sub mTimer_Elapsed(sender As Object, e As EventArgs)
        ' Skips a tick that was already queued when the timer was disabled.
        If mTimer.Enabled = False Then Return
        LiveBitmapData.ByteData = GrabSingleFrame(True)
        ' The clone gives each subscriber its own bitmap, so rotating it leaves LiveBitmap in
        ' sensor orientation for the next tick.
        Dim bmp32BitABGR As Bitmap = CType(LiveBitmap.Clone, Bitmap)
        ' Nothing for this enum is RotateNoneFlipNone, value 0, so the copy is transformed only
        ' when a rotation or flip is set.
        If mRotateFlip <> Nothing Then bmp32BitABGR.RotateFlip(mRotateFlip)
        RaiseEvent NewLiveGrab(Me, bmp32BitABGR)
    End Sub
    'All cameras use this to pull a grab from the camera.
    Function GrabSingleFrame(BytesAs32BitABGR As Boolean) As Byte()
        If mInitialized = False Then Throw New Exception("Camera not initialized.")
        Dim GrabResult As IGrabResult
        ' Only GrabOne runs under the mutex; the conversion below works on the result outside it.
        mMutex.WaitOne()
        Try
            ' GrabOne waits up to 500 ms; any exception it throws is caught and leaves GrabResult
            ' unset, so it is logged and returned as a timeout.
            GrabResult = mCamera.StreamGrabber.GrabOne(500)
        Catch ex As Exception
        Finally
            mMutex.ReleaseMutex()
        End Try
        If GrabResult Is Nothing Then
            LogFile.info("SurfaceMeasurement", "PylonCamera " & mModel & " " & mSerialNumber & " grab timeout occurred.")
            Return Nothing
        End If
        If GrabResult.GrabSucceeded = True Then
            If BytesAs32BitABGR = True Then
                ' Converts the raw pixel bytes using the bit depth chosen in Init and the two
                ' colouring flags; with False the raw buffer is returned unchanged.
                Return ImageSupport.bytes_as_BGRA(CType(DirectCast(GrabResult, IImage).PixelData, Byte()), mBitDepth, mColorSaturatedPixels, mColorDarkPixels)
            Else
                Return CType(DirectCast(GrabResult, IImage).PixelData, Byte())
            End If
        Else
            LogFile.info("SurfaceMeasurement", "PylonCamera " & mModel & " " & mSerialNumber & " grab failure: error code = " & GrabResult.ErrorCode)
            Return Nothing
        End If
    End Function

End Class
