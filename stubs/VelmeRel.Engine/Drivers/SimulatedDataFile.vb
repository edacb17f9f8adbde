' Stand-in support for the simulated camera of the maker's analysis engine (not served by any
' registry): reads a data file (akx_phase or akx_disp, through VelmeRel.Algorithms) for the frames,
' the height map and the settings it carries, and makes the fringe frames of a flat part when no
' file is given.
Imports VelmeRel.Algorithms

Namespace VelmeRel.Engine.Drivers

    Public Class SimulatedDataFile

        Private ReadOnly mFilename As String
        Private ReadOnly mFrames As New List(Of UShort())
        Private mSize As Size

        Private Sub New(Filename As String)
            mFilename = Filename
        End Sub

        Public ReadOnly Property Filename As String
            Get
                Return mFilename
            End Get
        End Property

        ''' <summary>The phase file (akx_phase) or the displacement file (akx_disp) read.</summary>
        Public Property Phase As akx_phase
        Public Property Disp As akx_disp

        Public ReadOnly Property Size As Size
            Get
                Return mSize
            End Get
        End Property

        ''' <summary>The file's region of interest in its pixels (the whole image when it has none).</summary>
        Public Property Roi As Rectangle
        Public Property FringeValue As Single
        Public Property PhaseAmplitudeThreshold As Single

        Public ReadOnly Property FrameCount As Integer
            Get
                Return mFrames.Count
            End Get
        End Property

        ''' <summary>The intensity images of the file (or of its first image for every camera).</summary>
        Public Function Frame(Index As Integer) As UShort()
            Return CType(mFrames(Math.Min(Index, mFrames.Count - 1)).Clone(), UShort())
        End Function

        ''' <summary>The intensity images of the file as Intensity16.</summary>
        Public Function Intensities() As List(Of Intensity16)
            Return mFrames.Select(Function(f) ToIntensity(f, mSize)).ToList()
        End Function

        Public Shared Function Open(Filename As String) As SimulatedDataFile
            Dim file As New SimulatedDataFile(Filename)
            Dim images As List(Of Intensity16)
            If Filename.EndsWith(".akx_disp", StringComparison.OrdinalIgnoreCase) Then
                file.Disp = New akx_disp(Filename)
                images = file.Disp.intensity
            Else
                file.Phase = New akx_phase(Filename)
                images = file.Phase.intensity
            End If
            If images Is Nothing OrElse images.Count = 0 Then Throw New IO.InvalidDataException("The data file " & Filename & " holds no intensity image.")
            file.mSize = images(0).size
            For Each image As Intensity16 In images
                file.mFrames.Add(To12Bit(image))
            Next
            Dim data As akx_phase = If(file.Disp, file.Phase)
            file.Roi = If(data.ROI, New Rectangle(Point.Empty, file.mSize))
            file.FringeValue = If(data.FringeValue Is Nothing, 0, data.FringeValue.val_as(VelmeRel.Utility.units.length.mil()))
            file.PhaseAmplitudeThreshold = If(data.PhaseAmplitudeThreshold, 0)
            Return file
        End Function

        ''' <summary>An image's pixels as 12-bit values (its ValidBits scaled to 12).</summary>
        Public Shared Function To12Bit(Image As Intensity16) As UShort()
            Dim shift As Integer = Image.ValidBits - 12
            Dim w As Integer = Image.cols
            Dim result(Image.rows * w - 1) As UShort
            For r As Integer = 0 To Image.rows - 1
                For c As Integer = 0 To w - 1
                    Dim v As Integer = Image(r, c)
                    result(r * w + c) = CUShort(Math.Min(4095, If(shift >= 0, v >> shift, v << -shift)))
                Next
            Next
            Return result
        End Function

        Public Shared Function ToIntensity(Pixels As UShort(), Size As Size) As Intensity16
            Dim image As New Intensity16(Pixels, Size.Width, Size.Height, False)
            image.ValidBits = 12
            Return image
        End Function

        ''' <summary>Nearest-neighbour resampling of a frame to another size.</summary>
        Public Shared Function Resample(Pixels As UShort(), FromSize As Size, ToSize As Size) As UShort()
            Dim result(ToSize.Width * ToSize.Height - 1) As UShort
            For y As Integer = 0 To ToSize.Height - 1
                Dim sy As Integer = Math.Min(FromSize.Height - 1, CInt(Math.Floor(y * FromSize.Height / ToSize.Height)))
                For x As Integer = 0 To ToSize.Width - 1
                    Dim sx As Integer = Math.Min(FromSize.Width - 1, CInt(Math.Floor(x * FromSize.Width / ToSize.Width)))
                    result(y * ToSize.Width + x) = Pixels(sy * FromSize.Width + sx)
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' The frame of a flat part under the grating: straight fringes (period 32 pixels, a quarter
        ''' period further for each camera of a group) on a lit background that falls off to the edges.
        ''' </summary>
        Public Shared Function FlatPartFringes(Size As Size, Camera As Integer) As UShort()
            Dim result(Size.Width * Size.Height - 1) As UShort
            Dim cx As Double = Size.Width / 2.0, cy As Double = Size.Height / 2.0
            Dim r As Double = Math.Sqrt(cx * cx + cy * cy)
            For y As Integer = 0 To Size.Height - 1
                For x As Integer = 0 To Size.Width - 1
                    Dim d As Double = Math.Sqrt((x - cx) ^ 2 + (y - cy) ^ 2) / r
                    Dim light As Double = 1900 * (1 - 0.35 * d * d)
                    Dim fringe As Double = 0.5 + 0.4 * Math.Cos(2 * Math.PI * (x / 32.0 + Camera / 4.0))
                    result(y * Size.Width + x) = CUShort(Math.Max(0, Math.Min(4095, 200 + light * fringe * 1.6)))
                Next
            Next
            Return result
        End Function

    End Class

End Namespace
