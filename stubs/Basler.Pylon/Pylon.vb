' Stand-in for Basler pylon .NET (Basler.Pylon): not served by any registry. The cameras are simulated in
' process: SimulatedCameras.Add registers one, and its frames come from the image it was given.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Basler.Pylon

    ''' <summary>The keys of an ICameraInfo.</summary>
    Public NotInheritable Class CameraInfoKey
        Public Const ModelName As String = "ModelName"
        Public Const SerialNumber As String = "SerialNumber"
        Public Const UserDefinedName As String = "UserDefinedName"
        Public Const DeviceType As String = "DeviceType"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Transport names, as ICameraInfo(CameraInfoKey.DeviceType) gives them.</summary>
    Public NotInheritable Class DeviceType
        Public Const GigE As String = "BaslerGigE"
        Public Const Usb As String = "BaslerUsb"
        Public Const BaslerGenTlCxpDeviceClass As String = "BaslerGenTlCxpDeviceClass"

        Private Sub New()
        End Sub
    End Class

    Public Interface ICameraInfo
        Default ReadOnly Property Item(key As String) As String
        ''' <summary>"Model (serial number)".</summary>
        ReadOnly Property FriendlyName As String
    End Interface

    ''' <summary>
    ''' The simulated cameras that CameraFinder lists. Each has a sensor the size of its source image, which
    ''' it sees as gray levels at ReferenceExposure (µs); other exposure times scale the levels and clip.
    ''' </summary>
    Public NotInheritable Class SimulatedCameras
        Private Shared ReadOnly mDevices As New List(Of SimulatedDevice)

        Private Sub New()
        End Sub

        ''' <summary>Adds a camera whose frames come from the bitmap (copied now).</summary>
        Public Shared Function Add(modelName As String, serialNumber As String, frameSource As Bitmap,
                                   Optional deviceType As String = Pylon.DeviceType.Usb, Optional userDefinedName As String = "",
                                   Optional referenceExposure As Double = 5000) As ICameraInfo
            If frameSource Is Nothing Then Throw New ArgumentNullException("frameSource")
            Return Register(New SimulatedDevice(modelName, serialNumber, deviceType, userDefinedName, referenceExposure, Nothing, New Bitmap(frameSource)))
        End Function

        ''' <summary>Adds a camera whose frames come from an image file, read again whenever it changes.</summary>
        Public Shared Function Add(modelName As String, serialNumber As String, frameFile As String,
                                   Optional deviceType As String = Pylon.DeviceType.Usb, Optional userDefinedName As String = "",
                                   Optional referenceExposure As Double = 5000) As ICameraInfo
            If Not IO.File.Exists(frameFile) Then Throw New IO.FileNotFoundException("The camera's frame file was not found.", frameFile)
            Return Register(New SimulatedDevice(modelName, serialNumber, deviceType, userDefinedName, referenceExposure, frameFile, Nothing))
        End Function

        Private Shared Function Register(device As SimulatedDevice) As ICameraInfo
            If String.IsNullOrWhiteSpace(device.Model) OrElse String.IsNullOrWhiteSpace(device.Serial) Then Throw New ArgumentException("A simulated camera needs a model name and a serial number.")
            SyncLock mDevices
                If mDevices.Any(Function(d) d.Serial = device.Serial) Then Throw New ArgumentException("A camera with serial number " & device.Serial & " is already registered.")
                mDevices.Add(device)
            End SyncLock
            Return device
        End Function

        ''' <summary>Unplugs the camera with this serial number.</summary>
        Public Shared Sub Remove(serialNumber As String)
            SyncLock mDevices
                mDevices.RemoveAll(Function(d) d.Serial = serialNumber)
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock mDevices
                mDevices.Clear()
            End SyncLock
        End Sub

        Friend Shared Function Devices() As List(Of SimulatedDevice)
            SyncLock mDevices
                Return New List(Of SimulatedDevice)(mDevices)
            End SyncLock
        End Function
    End Class

    ''' <summary>One registered camera: its identity, its parameter values and its sensor image.</summary>
    Friend Class SimulatedDevice
        Implements ICameraInfo

        Friend ReadOnly Model, Serial, Transport As String
        Friend ReadOnly ReferenceExposure As Double
        Friend ReadOnly Values As New Dictionary(Of String, Object)
        Friend Owner As Camera
        Private ReadOnly mFile As String
        Private mSource As Bitmap
        Private mFileTime As Date
        Private mSensor() As Byte
        Private mSensorSize As Size

        Friend Sub New(model As String, serial As String, transport As String, userName As String, referenceExposure As Double, file As String, source As Bitmap)
            Me.Model = model
            Me.Serial = serial
            Me.Transport = transport
            Me.ReferenceExposure = referenceExposure
            mFile = file
            mSource = source
            Values("DeviceUserID") = If(userName, "")
            ResetParameters()
        End Sub

        ''' <summary>The values a camera starts with; only DeviceUserID is kept across a reset.</summary>
        Friend Sub ResetParameters()
            SyncLock Values
                For Each key As String In Values.Keys.Where(Function(k) k <> "DeviceUserID").ToList()
                    Values.Remove(key)
                Next
                Values("ExposureTime") = ReferenceExposure
                Values("PixelFormat") = "Mono8"
                Values("AcquisitionMode") = "Continuous"
                For Each flag As String In {"ReverseX", "ReverseY", "CenterX", "CenterY"}
                    Values(flag) = False
                Next
                Values("OffsetX") = 0L
                Values("OffsetY") = 0L
            End SyncLock
        End Sub

        Default Public ReadOnly Property Item(key As String) As String Implements ICameraInfo.Item
            Get
                Select Case key
                    Case CameraInfoKey.ModelName : Return Model
                    Case CameraInfoKey.SerialNumber : Return Serial
                    Case CameraInfoKey.UserDefinedName : Return CStr(Values("DeviceUserID"))
                    Case CameraInfoKey.DeviceType : Return Transport
                    Case Else : Throw New KeyNotFoundException("Unknown camera info key '" & key & "'.")
                End Select
            End Get
        End Property

        Public ReadOnly Property FriendlyName As String Implements ICameraInfo.FriendlyName
            Get
                Return Model & " (" & Serial & ")"
            End Get
        End Property

        ''' <summary>The sensor's gray levels, row by row; the file is read again once it has changed.</summary>
        Friend Function Sensor(ByRef size As Size) As Byte()
            SyncLock Values
                If mFile IsNot Nothing AndAlso (mSensor Is Nothing OrElse IO.File.GetLastWriteTimeUtc(mFile) <> mFileTime) Then
                    mFileTime = IO.File.GetLastWriteTimeUtc(mFile)
                    Using bmp As New Bitmap(mFile)
                        ReadSensor(bmp)
                    End Using
                ElseIf mSensor Is Nothing Then
                    ReadSensor(mSource)
                End If
                If Not Values.ContainsKey("Width") Then
                    Values("Width") = CLng(mSensorSize.Width)
                    Values("Height") = CLng(mSensorSize.Height)
                End If
                size = mSensorSize
                Return mSensor
            End SyncLock
        End Function

        Private Sub ReadSensor(bmp As Bitmap)
            Dim w As Integer = bmp.Width, h As Integer = bmp.Height
            Dim gray(w * h - 1) As Byte
            Using argb As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(argb)
                    g.DrawImage(bmp, New Rectangle(0, 0, w, h), 0, 0, w, h, GraphicsUnit.Pixel)
                End Using
                Dim data As BitmapData = argb.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Try
                    Dim row(4 * w - 1) As Byte
                    For y As Integer = 0 To h - 1
                        Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, row.Length)
                        For x As Integer = 0 To w - 1
                            gray(y * w + x) = CByte((CInt(row(4 * x + 2)) * 299 + CInt(row(4 * x + 1)) * 587 + CInt(row(4 * x)) * 114) \ 1000)
                        Next
                    Next
                Finally
                    argb.UnlockBits(data)
                End Try
            End Using
            If mSensor IsNot Nothing AndAlso mSensorSize <> New Size(w, h) Then Values.Remove("Width") : Values.Remove("Height") : Values("OffsetX") = 0L : Values("OffsetY") = 0L
            mSensor = gray
            mSensorSize = New Size(w, h)
        End Sub
    End Class

    Public NotInheritable Class CameraFinder
        Private Sub New()
        End Sub

        Public Shared Function Enumerate() As List(Of ICameraInfo)
            Return SimulatedCameras.Devices().Cast(Of ICameraInfo).ToList()
        End Function

        Public Shared Function Enumerate(deviceType As String) As List(Of ICameraInfo)
            Return SimulatedCameras.Devices().Where(Function(d) d.Transport = deviceType).Cast(Of ICameraInfo).ToList()
        End Function
    End Class

    ''' <summary>A parameter's name; PLCamera lists them.</summary>
    Public Class ParameterName
        Friend ReadOnly Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public NotInheritable Class PLCamera
        Public Shared ReadOnly ExposureTime As New ParameterName("ExposureTime")
        Public Shared ReadOnly DeviceUserID As New ParameterName("DeviceUserID")
        Public Shared ReadOnly PixelFormat As New PixelFormatName()
        Public Shared ReadOnly ReverseX As New ParameterName("ReverseX")
        Public Shared ReadOnly ReverseY As New ParameterName("ReverseY")
        Public Shared ReadOnly AcquisitionMode As New AcquisitionModeName()
        Public Shared ReadOnly CenterX As New ParameterName("CenterX")
        Public Shared ReadOnly CenterY As New ParameterName("CenterY")
        Public Shared ReadOnly OffsetX As New ParameterName("OffsetX")
        Public Shared ReadOnly OffsetY As New ParameterName("OffsetY")
        Public Shared ReadOnly Width As New ParameterName("Width")
        Public Shared ReadOnly Height As New ParameterName("Height")
        Public Shared ReadOnly DeviceReset As New ParameterName("DeviceReset")

        Private Sub New()
        End Sub

        Public Class PixelFormatName
            Inherits ParameterName
            Public ReadOnly Mono8 As String = "Mono8"
            Public ReadOnly Mono10 As String = "Mono10"
            Public ReadOnly Mono12 As String = "Mono12"

            Friend Sub New()
                MyBase.New("PixelFormat")
            End Sub
        End Class

        Public Class AcquisitionModeName
            Inherits ParameterName
            Public ReadOnly SingleFrame As String = "SingleFrame"

            Friend Sub New()
                MyBase.New("AcquisitionMode")
            End Sub
        End Class
    End Class

    ''' <summary>The parameters that the camera emulator also has.</summary>
    Public NotInheritable Class PLCamEmuCamera
        Public Shared ReadOnly AcquisitionMode As New PLCamera.AcquisitionModeName()

        Private Sub New()
        End Sub
    End Class

    Public Class Camera
        Implements IDisposable

        ''' <summary>
        ''' Every simulated camera reports the same exposure range, 20 to 10,000,000 µs. A real
        ''' pylon camera reports its own limits, which depend on its model.
        ''' </summary>
        Private Const MinimumExposure As Double = 20, MaximumExposure As Double = 10000000
        Private ReadOnly mDevice As SimulatedDevice
        Private mOpen As Boolean

        Public Sub New(info As ICameraInfo)
            mDevice = TryCast(info, SimulatedDevice)
            If mDevice Is Nothing Then Throw New ArgumentException("The camera info does not come from CameraFinder.")
        End Sub

        Public Sub Open()
            If mOpen Then Return
            If Not SimulatedCameras.Devices().Contains(mDevice) Then Throw New Exception("The device has been removed from the PC.")
            SyncLock mDevice
                If mDevice.Owner IsNot Nothing Then Throw New Exception("The device is exclusively opened by another client.")
                mDevice.Sensor(Nothing)
                mDevice.Owner = Me
            End SyncLock
            mOpen = True
        End Sub

        Public Sub Close()
            SyncLock mDevice
                If mDevice.Owner Is Me Then mDevice.Owner = Nothing
            End SyncLock
            mOpen = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public ReadOnly Property Parameters(name As ParameterName) As Parameter
            Get
                Return New Parameter(Me, name.Name)
            End Get
        End Property

        Public ReadOnly Property StreamGrabber As StreamGrabber
            Get
                Return New StreamGrabber(Me)
            End Get
        End Property

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return mOpen
            End Get
        End Property

        Friend ReadOnly Property Device As SimulatedDevice
            Get
                Return mDevice
            End Get
        End Property

        Friend Sub CheckOpen()
            If Not mOpen Then Throw New InvalidOperationException("The camera is not open.")
        End Sub

        ''' <summary>
        ''' Only the minimum is checked here, with no step size. A real pylon camera also has an
        ''' increment for Width, Height and the offsets, and values that are not a multiple of it
        ''' are not accepted as given.
        ''' </summary>
        Friend Function Minimum(name As String) As Double
            Select Case name
                Case "ExposureTime" : Return MinimumExposure
                Case "Width", "Height" : Return 1
                Case "OffsetX", "OffsetY" : Return 0
                Case Else : Throw New InvalidOperationException("Parameter " & name & " has no minimum.")
            End Select
        End Function

        Friend Function Maximum(name As String) As Double
            Dim sensor As Size
            mDevice.Sensor(sensor)
            Dim v As Dictionary(Of String, Object) = mDevice.Values
            Select Case name
                Case "ExposureTime" : Return MaximumExposure
                Case "Width" : Return sensor.Width - CLng(v("OffsetX"))
                Case "Height" : Return sensor.Height - CLng(v("OffsetY"))
                Case "OffsetX" : Return sensor.Width - CLng(v("Width"))
                Case "OffsetY" : Return sensor.Height - CLng(v("Height"))
                Case Else : Throw New InvalidOperationException("Parameter " & name & " has no maximum.")
            End Select
        End Function

        ''' <summary>One frame: the ROI of the sensor, mirrored as set, scaled by exposure, in the pixel format.</summary>
        Friend Function Grab() As Byte()
            Dim sensorSize As Size
            Dim sensor() As Byte
            Dim v As Dictionary(Of String, Object)
            SyncLock mDevice.Values
                sensor = mDevice.Sensor(sensorSize)
                v = New Dictionary(Of String, Object)(mDevice.Values)
            End SyncLock
            Dim w As Integer = CInt(v("Width")), h As Integer = CInt(v("Height"))
            Dim x0 As Integer = If(CBool(v("CenterX")), (sensorSize.Width - w) \ 2, CInt(v("OffsetX")))
            Dim y0 As Integer = If(CBool(v("CenterY")), (sensorSize.Height - h) \ 2, CInt(v("OffsetY")))
            Dim maxLevel As Integer
            Select Case CStr(v("PixelFormat"))
                Case "Mono10" : maxLevel = 1023
                Case "Mono12" : maxLevel = 4095
                Case Else : maxLevel = 255
            End Select
            Dim gain As Double = CDbl(v("ExposureTime")) / mDevice.ReferenceExposure * maxLevel / 255
            Dim bytesPerPixel As Integer = If(maxLevel > 255, 2, 1)
            Dim frame(w * h * bytesPerPixel - 1) As Byte
            For y As Integer = 0 To h - 1
                Dim sy As Integer = y0 + If(CBool(v("ReverseY")), h - 1 - y, y)
                For x As Integer = 0 To w - 1
                    Dim sx As Integer = x0 + If(CBool(v("ReverseX")), w - 1 - x, x)
                    Dim level As Integer = CInt(Math.Min(maxLevel, sensor(sy * sensorSize.Width + sx) * gain))
                    Dim i As Integer = (y * w + x) * bytesPerPixel
                    frame(i) = CByte(level And &HFF)
                    If bytesPerPixel = 2 Then frame(i + 1) = CByte(level >> 8)
                Next
            Next
            Return frame
        End Function
    End Class

    ''' <summary>One parameter of an open camera.</summary>
    Public Class Parameter
        Private ReadOnly mCamera As Camera
        Private ReadOnly mName As String

        Friend Sub New(camera As Camera, name As String)
            mCamera = camera
            mName = name
        End Sub

        Public ReadOnly Property IsReadable As Boolean
            Get
                Return mCamera.IsOpen AndAlso mCamera.Device.Values.ContainsKey(mName)
            End Get
        End Property

        ''' <summary>
        ''' Here a parameter is writable whenever it is readable. On a real pylon camera, parameters
        ''' such as Width, Height and PixelFormat become unwritable while the stream grabber is
        ''' grabbing.
        ''' </summary>
        Public ReadOnly Property IsWritable As Boolean
            Get
                Return IsReadable
            End Get
        End Property

        Public Function GetValue() As Object
            mCamera.CheckOpen()
            Dim value As Object = Nothing
            SyncLock mCamera.Device.Values
                If Not mCamera.Device.Values.TryGetValue(mName, value) Then Throw New InvalidOperationException("Parameter " & mName & " is not readable.")
            End SyncLock
            Return value
        End Function

        Public Function GetMinimum() As Double
            mCamera.CheckOpen()
            Return mCamera.Minimum(mName)
        End Function

        Public Function GetMaximum() As Double
            mCamera.CheckOpen()
            Return mCamera.Maximum(mName)
        End Function

        ''' <summary>Sets the value after checking it against the parameter's range or choices.</summary>
        Public Sub SetValue(value As Object)
            mCamera.CheckOpen()
            Dim values As Dictionary(Of String, Object) = mCamera.Device.Values
            SyncLock values
                SetChecked(values, value)
            End SyncLock
        End Sub

        Private Sub SetChecked(values As Dictionary(Of String, Object), value As Object)
            Select Case mName
                Case "ExposureTime", "Width", "Height", "OffsetX", "OffsetY"
                    Dim number As Double = Convert.ToDouble(value)
                    If number < mCamera.Minimum(mName) OrElse number > mCamera.Maximum(mName) Then
                        Throw New ArgumentOutOfRangeException(mName, "Value " & number & " is out of range for " & mName & ".")
                    End If
                    values(mName) = If(mName = "ExposureTime", CObj(number), CObj(CLng(number)))
                Case "PixelFormat"
                    If Not {"Mono8", "Mono10", "Mono12"}.Contains(CStr(value)) Then Throw New ArgumentException("Pixel format " & CStr(value) & " is not supported.")
                    values(mName) = CStr(value)
                Case "AcquisitionMode"
                    If Not {"SingleFrame", "Continuous"}.Contains(CStr(value)) Then Throw New ArgumentException("Acquisition mode " & CStr(value) & " is not supported.")
                    values(mName) = CStr(value)
                Case "ReverseX", "ReverseY", "CenterX", "CenterY"
                    values(mName) = CBool(value)
                Case "DeviceUserID"
                    values(mName) = CStr(value)
                Case Else
                    Throw New InvalidOperationException("Parameter " & mName & " is not writable.")
            End Select
        End Sub

        ''' <summary>Runs a command parameter: DeviceReset restores the defaults and closes the camera, which stays connected.</summary>
        Public Sub Execute()
            mCamera.CheckOpen()
            If mName <> "DeviceReset" Then Throw New InvalidOperationException("Parameter " & mName & " is not a command.")
            mCamera.Device.ResetParameters()
            mCamera.Close()
        End Sub
    End Class

    Public Class StreamGrabber
        Private ReadOnly mCamera As Camera

        Friend Sub New(camera As Camera)
            mCamera = camera
        End Sub

        ''' <summary>Grabs one frame; a source that can't be read gives a failed result.</summary>
        Public Function GrabOne(timeoutMs As Integer) As IGrabResult
            mCamera.CheckOpen()
            Try
                Return New GrabResult(mCamera.Grab(), 0)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                Return New GrabResult(Nothing, 1)
            End Try
        End Function
    End Class

    Public Interface IImage
        ''' <summary>The pixels row by row: one byte each for Mono8, two (little-endian) for Mono10 and Mono12.</summary>
        ReadOnly Property PixelData As Object
    End Interface

    Public Interface IGrabResult
        ReadOnly Property GrabSucceeded As Boolean
        ReadOnly Property ErrorCode As Integer
    End Interface

    Friend Class GrabResult
        Implements IGrabResult, IImage

        Private ReadOnly mData() As Byte
        Private ReadOnly mErrorCode As Integer

        Friend Sub New(data() As Byte, errorCode As Integer)
            mData = data
            mErrorCode = errorCode
        End Sub

        Public ReadOnly Property GrabSucceeded As Boolean Implements IGrabResult.GrabSucceeded
            Get
                Return mErrorCode = 0
            End Get
        End Property

        Public ReadOnly Property ErrorCode As Integer Implements IGrabResult.ErrorCode
            Get
                Return mErrorCode
            End Get
        End Property

        Public ReadOnly Property PixelData As Object Implements IImage.PixelData
            Get
                Return mData
            End Get
        End Property
    End Class

End Namespace
