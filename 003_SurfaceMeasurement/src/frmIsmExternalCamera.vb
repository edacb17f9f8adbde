Option Explicit On

Imports VelmeRel.Algorithms

''' <summary>
''' The ISM external inspection camera: a live view while the window is active, and averaged,
''' smoothed grabs for the inspection. Closing the window only hides it.
''' </summary>
Public Class frmIsmExternalCamera
    Inherits Form

    Private mPylonCamera As PylonCamera
    Private mPictureBox As PictureBox

    ''' <summary>
    ''' Side in pixels of the square box filter the inspection grabs are smoothed with (1: none).
    ''' </summary>
    Public Shared Property SmoothingFilter As Integer = 3

    ''' <summary>
    ''' Opens the camera found by model name, serial number or user-defined name; throws
    ''' PylonCamera.CameraNotConnectedException when no such camera is connected.
    ''' </summary>
    Public Sub New(ByVal CameraModelOrSerialNumber As String)
        MyBase.New()
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        Text = "External Inspection Camera"
        mPylonCamera = New PylonCamera()
        mPylonCamera.Init(False, CameraModelOrSerialNumber, Rectangle.Empty, False, False)
        AddHandler mPylonCamera.NewLiveGrab, AddressOf mPylonCamera_NewLiveGrab
        mPictureBox = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Black}
        Controls.Add(mPictureBox)
        ' The window opens at a quarter of the sensor size.
        ClientSize = New Size(CInt(mPylonCamera.CameraResolution.Width * 0.25), CInt(mPylonCamera.CameraResolution.Height * 0.25))
    End Sub

    Public ReadOnly Property CameraResolution() As Size
        Get
            Return mPylonCamera.CameraResolution
        End Get
    End Property

    ''' <summary>
    ''' Microseconds; the camera clamps the value to its range.
    ''' </summary>
    Public Property CameraExposureTime() As Integer
        Get
            Return mPylonCamera.ExposureTime
        End Get
        Set(ByVal Value As Integer)
            If Value < 10 Then Throw New Exception("CameraExposureTime cannot be less than 10.")
            mPylonCamera.ExposureTime = Value
        End Set
    End Property

    ''' <summary>
    ''' The mean of ExposureCount frames (1 to 99), smoothed with a SmoothingFilterSize box filter,
    ''' with LightCompensation added when given. Live view stays stopped for the whole series.
    ''' </summary>
    Public Function Grab(ByVal ExposureCount As Integer, ByVal SmoothingFilterSize As Integer, ByVal LightCompensation As Intensity16, ByVal RestartLiveView As Boolean) As Intensity16
        If ExposureCount < 1 Then Throw New Exception("ExposureCount cannot be less than 1.")
        If ExposureCount > 99 Then Throw New Exception("ExposureCount maximum is 99.")
        Dim Width As Integer = mPylonCamera.CameraResolution.Width
        Dim Height As Integer = mPylonCamera.CameraResolution.Height
        Dim Sum(Width * Height - 1) As Integer
        mPylonCamera.StopLiveView()
        Try
            For Exposure As Integer = 1 To ExposureCount
                Dim Bytes() As Byte = mPylonCamera.GrabSingleFrame(False)
                If Bytes Is Nothing Then Throw New Exception("The external inspection camera did not deliver a frame.")
                For i As Integer = 0 To Sum.Length - 1
                    Sum(i) += If(mPylonCamera.BitDepth > 8, CInt(BitConverter.ToUInt16(Bytes, 2 * i)), CInt(Bytes(i)))
                Next
            Next
        Finally
            If RestartLiveView Then mPylonCamera.StartLiveView()
        End Try
        Dim Mean(Sum.Length - 1) As Integer
        For i As Integer = 0 To Sum.Length - 1
            Mean(i) = CInt(Sum(i) / ExposureCount)
        Next
        Dim Result As New Intensity16(BoxFilter(Mean, Width, Height, SmoothingFilterSize), Width, Height, True)
        Result.ValidBits = mPylonCamera.BitDepth
        If LightCompensation IsNot Nothing Then CType(Result, Matrix16).bounded_add(CType(LightCompensation, Matrix16))
        Return Result
    End Function

    ''' <summary>
    ''' Mean over a Size x Size window (cut at the borders), from running sums per column.
    ''' </summary>
    Private Shared Function BoxFilter(ByVal Pixels() As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Size As Integer) As UShort()
        Dim Result(Pixels.Length - 1) As UShort
        Dim r As Integer = Math.Max(0, (Size - 1) \ 2)
        Dim ColumnSum(Width - 1) As Integer, ColumnCount As Integer
        For y As Integer = -r To Height - 1
            ' The window's rows are y - r to y + r; the row entering is y + r and the row leaving y - r - 1.
            Dim Entering As Integer = y + r, Leaving As Integer = y - r - 1
            If Entering < Height Then
                For x As Integer = 0 To Width - 1 : ColumnSum(x) += Pixels(Entering * Width + x) : Next
                ColumnCount += 1
            End If
            If Leaving >= 0 Then
                For x As Integer = 0 To Width - 1 : ColumnSum(x) -= Pixels(Leaving * Width + x) : Next
                ColumnCount -= 1
            End If
            If y < 0 Then Continue For
            Dim RowSum As Integer = 0, Count As Integer = 0
            For x As Integer = -r To Width - 1
                If x + r < Width Then RowSum += ColumnSum(x + r) : Count += 1
                If x - r - 1 >= 0 Then RowSum -= ColumnSum(x - r - 1) : Count -= 1
                If x >= 0 Then Result(y * Width + x) = CUShort(Math.Min(65535, RowSum \ (Count * ColumnCount)))
            Next
        Next
        Return Result
    End Function

    Private Sub frmIsmExternalCamera_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        mPylonCamera.StartLiveView()
    End Sub

    Private Sub frmIsmExternalCamera_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        mPylonCamera.StopLiveView()
    End Sub

    Private Sub frmIsmExternalCamera_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        Else
            mPylonCamera.StopLiveView()
            mPylonCamera.ShutDown()
        End If
    End Sub

    Private Sub mPylonCamera_NewLiveGrab(ByVal sender As Object, ByVal Image As Bitmap)
        If Not (Visible AndAlso IsHandleCreated) Then Image.Dispose() : Exit Sub
        BeginInvoke(New Action(Sub()
                                   Dim Previous As System.Drawing.Image = mPictureBox.Image
                                   mPictureBox.Image = Image
                                   If Previous IsNot Nothing Then Previous.Dispose()
                               End Sub))
    End Sub

End Class
