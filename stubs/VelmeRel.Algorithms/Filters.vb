' Stand-in for the maker's VelmeRel.Algorithms filters (not served by any registry): the phase and
' displacement filters of a recipe. Each works in place on measured data: on an akx_disp its height
' map, on an akx_phase its phase, or on a grid (MatrixSingle, Displacement) or image (Matrix16)
' given directly. NaN marks a pixel without data; filters leave such pixels out.
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms.Filters

    Public Interface IFilter
        ''' <summary>The filter's kind: its class name, e.g. "PhaseAmplitudeThresholdFilter".</summary>
        ReadOnly Property name As String
        Sub apply(Data As Object)
    End Interface

    ''' <summary>How a neighbourhood filter treats pixels near the border or beside missing data.</summary>
    Public Enum EdgeMode_t
        ''' <summary>Averages over the neighbours that have data.</summary>
        WithDataAverage
        ''' <summary>Leaves pixels whose neighbourhood is incomplete unchanged.</summary>
        Unchanged
    End Enum

    Public MustInherit Class FilterBase
        Implements IFilter

        Public ReadOnly Property name As String Implements IFilter.name
            Get
                Return [GetType]().Name
            End Get
        End Property

        Public Sub apply(Data As Object) Implements IFilter.apply
            Dim file As akx_phase = TryCast(Data, akx_phase)
            If file IsNot Nothing Then
                ApplyFile(file)
                Return
            End If
            Dim image As Matrix16 = TryCast(Data, Matrix16)
            If image IsNot Nothing Then
                ' Images are filtered as Single grids and written back within their range.
                Dim grid As New MatrixSingle(image.cols, image.rows)
                For r As Integer = 0 To image.rows - 1
                    For c As Integer = 0 To image.cols - 1
                        grid(r, c) = image(r, c)
                    Next
                Next
                ApplyGrid(grid, Nothing)
                For r As Integer = 0 To image.rows - 1
                    For c As Integer = 0 To image.cols - 1
                        If Not Single.IsNaN(grid(r, c)) Then image(r, c) = CUShort(Math.Max(0, Math.Min(image.full_scale, Math.Round(grid(r, c)))))
                    Next
                Next
                Return
            End If
            Dim m As MatrixSingle = TryCast(Data, MatrixSingle)
            If m Is Nothing Then Throw New ArgumentException(name & " cannot filter a " & If(Data Is Nothing, "Nothing", Data.GetType().Name) & ".")
            ApplyGrid(m, Nothing)
        End Sub

        ''' <summary>Filters the height map of a displacement file, else the phase.</summary>
        Protected Overridable Sub ApplyFile(File As akx_phase)
            Dim disp As akx_disp = TryCast(File, akx_disp)
            Dim grid As MatrixSingle = If(disp IsNot Nothing AndAlso disp.disp IsNot Nothing, disp.disp, File.phase)
            If grid IsNot Nothing Then ApplyGrid(grid, File)
        End Sub

        ''' <summary>Filters Grid in place; File is the data it belongs to, or Nothing.</summary>
        Protected MustOverride Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)

        ''' <summary>Count, sum and sum of squares of the values of a k × k neighbourhood of (r, c) that have data.</summary>
        Protected Shared Sub Neighbourhood(Grid As MatrixSingle, r As Integer, c As Integer, k As Integer, ByRef Count As Integer, ByRef Sum As Double, ByRef SumOfSquares As Double)
            Count = 0 : Sum = 0 : SumOfSquares = 0
            Dim h As Integer = k \ 2
            For y As Integer = Math.Max(0, r - h) To Math.Min(Grid.rows - 1, r + h)
                For x As Integer = Math.Max(0, c - h) To Math.Min(Grid.cols - 1, c + h)
                    Dim v As Single = Grid(y, x)
                    If Single.IsNaN(v) Then Continue For
                    Count += 1 : Sum += v : SumOfSquares += CDbl(v) * v
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Smooths by a KernelSize × KernelSize mean, Passes times; a pixel further than SpikeThreshold
    ''' standard deviations from its neighbours' mean is first replaced by that mean.
    ''' </summary>
    Public Class MovingAverage
        Inherits FilterBase

        Public Sub New()
        End Sub

        Public Sub New(KernelSize As Integer, SpikeThreshold As Single, Passes As Integer)
            Me.KernelSize = KernelSize
            Me.SpikeThreshold = SpikeThreshold
            Me.Passes = Passes
        End Sub

        Public Property KernelSize As Integer = 5
        Public Property SpikeThreshold As Single = 3
        Public Property Passes As Integer = 1
        Public Property edgemode As EdgeMode_t = EdgeMode_t.WithDataAverage

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            Dim k As Integer = Math.Max(1, KernelSize)
            Dim n As Integer, sum As Double, squares As Double
            For pass As Integer = 1 To Math.Max(1, Passes)
                ' Spikes first: a value far from its neighbours (itself left out) takes their mean.
                Dim source As New MatrixSingle(Grid)
                If SpikeThreshold > 0 Then
                    For r As Integer = 0 To Grid.rows - 1
                        For c As Integer = 0 To Grid.cols - 1
                            Dim v As Single = Grid(r, c)
                            If Single.IsNaN(v) Then Continue For
                            Neighbourhood(Grid, r, c, k, n, sum, squares)
                            n -= 1 : sum -= v : squares -= CDbl(v) * v
                            If n < 2 Then Continue For
                            Dim mean As Double = sum / n
                            Dim sd As Double = Math.Sqrt(Math.Max(0, squares / n - mean * mean))
                            If Math.Abs(v - mean) > SpikeThreshold * Math.Max(sd, 0.000001) Then source(r, c) = CSng(mean)
                        Next
                    Next
                End If
                For r As Integer = 0 To Grid.rows - 1
                    For c As Integer = 0 To Grid.cols - 1
                        If Single.IsNaN(source(r, c)) Then Continue For
                        Neighbourhood(source, r, c, k, n, sum, squares)
                        Grid(r, c) = If(edgemode = EdgeMode_t.Unchanged AndAlso n < k * k, source(r, c), CSng(sum / n))
                    Next
                Next
            Next
        End Sub
    End Class

    ''' <summary>Smooths with a Gaussian of the given kernel size (sigma = size / 6), leaving out pixels without data.</summary>
    Public Class GaussianBlurFilter
        Inherits FilterBase

        Public Sub New()
        End Sub

        Public Sub New(KernelSize As Integer)
            Me.KernelSize = KernelSize
        End Sub

        Public Property KernelSize As Integer = 5

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            Dim h As Integer = Math.Max(1, KernelSize) \ 2
            Dim sigma As Double = Math.Max(0.5, KernelSize / 6.0)
            Dim source As New MatrixSingle(Grid)
            Dim kernel(2 * h, 2 * h) As Double
            For y As Integer = -h To h
                For x As Integer = -h To h
                    kernel(y + h, x + h) = Math.Exp(-(y * y + x * x) / (2 * sigma * sigma))
                Next
            Next
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    If Single.IsNaN(source(r, c)) Then Continue For
                    Dim sum As Double = 0, weight As Double = 0
                    For y As Integer = Math.Max(0, r - h) To Math.Min(Grid.rows - 1, r + h)
                        For x As Integer = Math.Max(0, c - h) To Math.Min(Grid.cols - 1, c + h)
                            If Single.IsNaN(source(y, x)) Then Continue For
                            Dim w As Double = kernel(y - r + h, x - c + h)
                            sum += w * source(y, x)
                            weight += w
                        Next
                    Next
                    Grid(r, c) = CSng(sum / weight)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Levels the data: subtracts the least-squares plane of FitRegion (the whole data when Nothing);
    ''' Offset then sets the zero: the mean of FitRegion, or of the whole region.
    ''' </summary>
    Public Class LSFRotate
        Inherits FilterBase

        Public Enum OffsetValue
            RegionOfInterest
            FitRegion
        End Enum

        ''' <summary>The part of the data (normalized to its size) the plane is fitted to; Nothing for all of it.</summary>
        Public Property FitRegion As NormalizedRectangleWithShape
        Public Property Offset As OffsetValue = OffsetValue.RegionOfInterest

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            Dim plane As Double() = FitPlane(Grid, FitRegion)
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    If Not Single.IsNaN(Grid(r, c)) Then Grid(r, c) = CSng(Grid(r, c) - (plane(0) + plane(1) * c + plane(2) * r))
                Next
            Next
            If Offset = OffsetValue.RegionOfInterest Then
                Dim valid As List(Of Single) = Grid.valid_values().ToList()
                If valid.Count = 0 Then Return
                Dim mean As Single = CSng(valid.Average(Function(v) CDbl(v)))
                For r As Integer = 0 To Grid.rows - 1
                    For c As Integer = 0 To Grid.cols - 1
                        Grid(r, c) -= mean
                    Next
                Next
            End If
        End Sub

        ''' <summary>The plane a + b·col + c·row fitted to the valid pixels of Grid inside Region (all when Nothing).</summary>
        Friend Shared Function FitPlane(Grid As MatrixSingle, Region As NormalizedRectangleWithShape) As Double()
            Dim a(2, 3) As Double
            Dim inside As Func(Of Integer, Integer, Boolean) = If(Region Is Nothing, Function(col As Integer, row As Integer) True, Region.Contains(Grid.size))
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    Dim v As Single = Grid(r, c)
                    If Single.IsNaN(v) OrElse Not inside(c, r) Then Continue For
                    Dim t As Double() = {1, c, r}
                    For i As Integer = 0 To 2
                        For j As Integer = 0 To 2
                            a(i, j) += t(i) * t(j)
                        Next
                        a(i, 3) += t(i) * v
                    Next
                Next
            Next
            Return LeastSquares.Solve(a, 3)
        End Function
    End Class

    ''' <summary>
    ''' The phase of the frames: when the data has no phase and three or more equally shifted frames,
    ''' the N-step phase-shifting formula gives the wrapped phase and its amplitude, which are then
    ''' unwrapped along rows and down the first column.
    ''' </summary>
    Public Class AKMPhase
        Inherits FilterBase

        Protected Overrides Sub ApplyFile(File As akx_phase)
            If File.phase IsNot Nothing OrElse File.intensity.Count < 3 Then Return
            Dim n As Integer = File.intensity.Count
            Dim size As Size = File.intensity(0).size
            Dim phase As New MatrixSingle(size.Width, size.Height) With {.lres = File.lres, .metadata = File.metadata}
            Dim amplitude As New MatrixSingle(size.Width, size.Height) With {.lres = File.lres}
            For r As Integer = 0 To size.Height - 1
                For c As Integer = 0 To size.Width - 1
                    Dim s As Double = 0, co As Double = 0
                    For k As Integer = 0 To n - 1
                        Dim d As Double = 2 * Math.PI * k / n
                        s += File.intensity(k)(r, c) * Math.Sin(d)
                        co += File.intensity(k)(r, c) * Math.Cos(d)
                    Next
                    phase(r, c) = CSng(Math.Atan2(-s, co))
                    amplitude(r, c) = CSng(2 / n * Math.Sqrt(s * s + co * co))
                Next
            Next
            Unwrap(phase)
            File.phase = phase
            File.amplitude = amplitude
        End Sub

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            ' A grid given alone is taken as wrapped phase.
            Unwrap(Grid)
        End Sub

        Private Shared Sub Unwrap(Grid As MatrixSingle)
            For r As Integer = 0 To Grid.rows - 1
                If r > 0 Then Grid(r, 0) = Follow(Grid(r - 1, 0), Grid(r, 0))
                For c As Integer = 1 To Grid.cols - 1
                    Grid(r, c) = Follow(Grid(r, c - 1), Grid(r, c))
                Next
            Next
        End Sub

        ''' <summary>Value shifted by whole turns to lie within half a turn of Previous.</summary>
        Private Shared Function Follow(Previous As Single, Value As Single) As Single
            If Single.IsNaN(Previous) OrElse Single.IsNaN(Value) Then Return Value
            Return CSng(Value - 2 * Math.PI * Math.Round((Value - Previous) / (2 * Math.PI)))
        End Function
    End Class

    ''' <summary>
    ''' Leaves out (NaN) the pixels whose phase amplitude is below Threshold times the largest
    ''' amplitude (MaxThreshold when set, else the largest of the data).
    ''' </summary>
    Public Class PhaseAmplitudeThresholdFilter
        Inherits FilterBase

        Public Property Threshold As Single
        Public Property MaxThreshold As Single

        Protected Overrides Sub ApplyFile(File As akx_phase)
            Dim amplitude As MatrixSingle = If(File.amplitude, File.relative_amplitude())
            Dim largest As Single = If(MaxThreshold > 0, MaxThreshold, amplitude.valid_values().DefaultIfEmpty(0).Max())
            Dim limit As Single = Threshold * largest
            For Each grid As MatrixSingle In File.DataGrids().Where(Function(g) g IsNot amplitude)
                For r As Integer = 0 To Math.Min(grid.rows, amplitude.rows) - 1
                    For c As Integer = 0 To Math.Min(grid.cols, amplitude.cols) - 1
                        If Not (amplitude(r, c) >= limit) Then grid(r, c) = Single.NaN
                    Next
                Next
            Next
        End Sub

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            ' A grid alone is taken as the amplitude: pixels below the threshold lose their data.
            Dim largest As Single = If(MaxThreshold > 0, MaxThreshold, Grid.valid_values().DefaultIfEmpty(0).Max())
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    If Grid(r, c) < Threshold * largest Then Grid(r, c) = Single.NaN
                Next
            Next
        End Sub
    End Class

    ''' <summary>Subtracts a reference height map (in the data's unit), resized to the data when SizeMismatchPolicy allows.</summary>
    Public Class SubtractReferenceFilter
        Inherits FilterBase

        Public Enum SizeMismatchOption
            ThrowException
            ResizeUpsample
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Reference As Displacement)
            Me.Reference = Reference
        End Sub

        Public Property Reference As Displacement
        Public Property SizeMismatchPolicy As SizeMismatchOption = SizeMismatchOption.ThrowException

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            If Reference Is Nothing Then Return
            Dim target As Displacement = TryCast(Grid, Displacement)
            Dim ref As Displacement = If(target Is Nothing, Reference, Reference.val_as(target.unit))
            If ref.size <> Grid.size AndAlso SizeMismatchPolicy <> SizeMismatchOption.ResizeUpsample Then
                Throw New InvalidOperationException("The reference (" & ref.size.ToString() & ") and the data (" & Grid.size.ToString() & ") differ in size.")
            End If
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    Grid(r, c) -= Sample(ref, (c + 0.5) * ref.cols / Grid.cols - 0.5, (r + 0.5) * ref.rows / Grid.rows - 0.5)
                Next
            Next
        End Sub

        ''' <summary>The bilinear value of Grid at (X, Y), clamped to its bounds.</summary>
        Private Shared Function Sample(Grid As MatrixSingle, X As Double, Y As Double) As Single
            X = Math.Max(0, Math.Min(Grid.cols - 1, X)) : Y = Math.Max(0, Math.Min(Grid.rows - 1, Y))
            Dim x0 As Integer = CInt(Math.Floor(X)), y0 As Integer = CInt(Math.Floor(Y))
            Dim x1 As Integer = Math.Min(Grid.cols - 1, x0 + 1), y1 As Integer = Math.Min(Grid.rows - 1, y0 + 1)
            Dim fx As Double = X - x0, fy As Double = Y - y0
            Return CSng((Grid(y0, x0) * (1 - fx) + Grid(y0, x1) * fx) * (1 - fy) + (Grid(y1, x0) * (1 - fx) + Grid(y1, x1) * fx) * fy)
        End Function
    End Class

    ''' <summary>Leaves out (NaN) the pixels the mask does not keep.</summary>
    Public Class MaskFilter
        Inherits FilterBase

        Public Sub New()
        End Sub

        Public Sub New(Mask As akx_mask)
            Me.Mask = Mask
        End Sub

        Public Property Mask As akx_mask

        Protected Overrides Sub ApplyFile(File As akx_phase)
            For Each grid As MatrixSingle In File.DataGrids()
                ApplyGrid(grid, File)
            Next
        End Sub

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            If Mask Is Nothing Then Return
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    If Not Mask.keep(r, c) Then Grid(r, c) = Single.NaN
                Next
            Next
        End Sub
    End Class

    ''' <summary>Turns displacement into calibrated height with a volumetric calibration; outside its measured range a pixel has no data.</summary>
    Public Class VolumetricCalibrationFilter
        Inherits FilterBase

        Public Property VolCalib As VolumetricCalibration

        Protected Overridable ReadOnly Property UsesDomain As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub ApplyGrid(Grid As MatrixSingle, File As akx_phase)
            If VolCalib Is Nothing OrElse VolCalib.coefficients Is Nothing Then Throw New InvalidOperationException("The volumetric calibration has no coefficients.")
            ' The coefficients are per camera pixel: a region's data is offset by where it lies (its ROI).
            Dim at As Point = If(File IsNot Nothing AndAlso File.ROI.HasValue, File.ROI.Value.Location, Point.Empty)
            For r As Integer = 0 To Grid.rows - 1
                For c As Integer = 0 To Grid.cols - 1
                    Dim d As Single = Grid(r, c)
                    Dim fr As Integer = r + at.Y, fc As Integer = c + at.X
                    If UsesDomain AndAlso VolCalib.domain_min IsNot Nothing AndAlso VolCalib.domain_max IsNot Nothing AndAlso fr < VolCalib.domain_min.rows AndAlso fc < VolCalib.domain_min.cols Then
                        If d < VolCalib.domain_min(fr, fc) OrElse d > VolCalib.domain_max(fr, fc) Then Grid(r, c) = Single.NaN : Continue For
                    End If
                    Grid(r, c) = VolCalib.height(fr, fc, d)
                Next
            Next
            Dim target As Displacement = TryCast(Grid, Displacement)
            If target IsNot Nothing Then target.unit = VolCalib.coefficients(0).unit
        End Sub
    End Class

    ''' <summary>The second-order calibration (three coefficients), applied over the whole range.</summary>
    Public Class VolumetricCalibrationFilter2
        Inherits VolumetricCalibrationFilter

        Protected Overrides ReadOnly Property UsesDomain As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

End Namespace
