' Stand-in support for the XY calibration of the maker's analysis engine (not served by any
' registry): finds the circles of a circle-grid target in camera images (threshold at the local mean,
' connected regions, centroids), orders them into the grid and fits the ideal grid to them: the
' centre (CX, CY), the spacing in pixels (FX, FY) and the radial distortion K1.
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine.Drivers

Namespace VelmeRel.Engine

    Friend Class CircleGridFit

        Public Property ImageSize As Size
        Public Property CX As Single
        Public Property CY As Single
        Public Property FX As Single
        Public Property FY As Single
        Public Property K1 As Single
        Public Property AverageSpacing As Single

        ''' <summary>Fits the grid (Layout = circles across, down) to the circles found in every image.</summary>
        Public Shared Function Fit(Images As List(Of Intensity16), Layout As Size) As CircleGridFit
            Dim result As New CircleGridFit
            Dim spacings As New List(Of Double)
            Dim k1s As New List(Of Double)
            Dim centres As New List(Of PointF)
            For Each image As Intensity16 In Images
                Dim size As Size = CType(image, Matrix16).size
                result.ImageSize = size
                Dim grid As List(Of PointF) = FindGrid(SimulatedDataFile.To12Bit(image), size, Layout)
                If grid Is Nothing Then Continue For
                Dim spacing As Double = MeanNeighbourDistance(grid, Layout)
                spacings.Add(spacing)
                Dim c As New PointF(grid.Average(Function(p) p.X), grid.Average(Function(p) p.Y))
                centres.Add(c)
                k1s.Add(RadialDistortion(grid, Layout, c, spacing))
            Next
            If spacings.Count = 0 Then Throw New InvalidOperationException("No circle grid of " & Layout.Width & " x " & Layout.Height & " circles was found in the calibration images.")
            result.AverageSpacing = CSng(spacings.Average())
            result.CX = centres.Average(Function(p) p.X)
            result.CY = centres.Average(Function(p) p.Y)
            ' The focal scale: the half diagonal of the image in pixels normalises the coordinates.
            Dim scale As Single = CSng(Math.Sqrt(result.ImageSize.Width ^ 2 + result.ImageSize.Height ^ 2) / 2)
            result.FX = scale
            result.FY = scale
            result.K1 = CSng(k1s.Average())
            Return result
        End Function

        ''' <summary>
        ''' The circle centres ordered row by row, or Nothing when the count does not match the layout.
        ''' A circle pixel is a quarter darker (or brighter) than the mean around it, so an unevenly lit
        ''' target is read as well as an even one.
        ''' </summary>
        Private Shared Function FindGrid(Pixels As UShort(), Size As Size, Layout As Size) As List(Of PointF)
            Dim mean As Double() = LocalMean(Pixels, Size, Math.Max(4, Math.Min(Size.Width, Size.Height) \ 12))
            Dim expected As Integer = Layout.Width * Layout.Height
            For Each dark As Boolean In {True, False}
                Dim centres As List(Of PointF) = Regions(Pixels, Size, Function(v, i) If(dark, v < 0.75 * mean(i), v > 1.25 * mean(i)))
                If centres.Count <> expected Then Continue For
                Dim rows As List(Of PointF) = centres.OrderBy(Function(p) p.Y).ToList()
                Dim ordered As New List(Of PointF)
                For r As Integer = 0 To Layout.Height - 1
                    ordered.AddRange(rows.Skip(r * Layout.Width).Take(Layout.Width).OrderBy(Function(p) p.X))
                Next
                Return ordered
            Next
            Return Nothing
        End Function

        ''' <summary>The mean of each pixel's square of half side Radius (cut at the borders).</summary>
        Private Shared Function LocalMean(Pixels As UShort(), Size As Size, Radius As Integer) As Double()
            Dim w As Integer = Size.Width, h As Integer = Size.Height
            Dim sums((w + 1) * (h + 1) - 1) As Double
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    sums((y + 1) * (w + 1) + x + 1) = Pixels(y * w + x) + sums(y * (w + 1) + x + 1) + sums((y + 1) * (w + 1) + x) - sums(y * (w + 1) + x)
                Next
            Next
            Dim result(w * h - 1) As Double
            For y As Integer = 0 To h - 1
                Dim y0 As Integer = Math.Max(0, y - Radius), y1 As Integer = Math.Min(h, y + Radius + 1)
                For x As Integer = 0 To w - 1
                    Dim x0 As Integer = Math.Max(0, x - Radius), x1 As Integer = Math.Min(w, x + Radius + 1)
                    result(y * w + x) = (sums(y1 * (w + 1) + x1) - sums(y0 * (w + 1) + x1) - sums(y1 * (w + 1) + x0) + sums(y0 * (w + 1) + x0)) / ((y1 - y0) * (x1 - x0))
                Next
            Next
            Return result
        End Function

        ''' <summary>The centroids of the connected regions of pixels that match (regions touching the border are left out).</summary>
        Private Shared Function Regions(Pixels As UShort(), Size As Size, Match As Func(Of Double, Integer, Boolean)) As List(Of PointF)
            Dim w As Integer = Size.Width, h As Integer = Size.Height
            Dim seen(w * h - 1) As Boolean
            Dim result As New List(Of PointF)
            Dim stack As New Stack(Of Integer)
            For start As Integer = 0 To w * h - 1
                If seen(start) OrElse Not Match(Pixels(start), start) Then Continue For
                Dim sx As Double = 0, sy As Double = 0, n As Integer = 0
                Dim border As Boolean = False
                seen(start) = True
                stack.Push(start)
                Do While stack.Count > 0
                    Dim i As Integer = stack.Pop()
                    Dim x As Integer = i Mod w, y As Integer = i \ w
                    sx += x : sy += y : n += 1
                    If x = 0 OrElse y = 0 OrElse x = w - 1 OrElse y = h - 1 Then border = True
                    For Each j As Integer In {If(x > 0, i - 1, -1), If(x < w - 1, i + 1, -1), If(y > 0, i - w, -1), If(y < h - 1, i + w, -1)}
                        If j >= 0 AndAlso Not seen(j) AndAlso Match(Pixels(j), j) Then
                            seen(j) = True
                            stack.Push(j)
                        End If
                    Next
                Loop
                If Not border AndAlso n >= 4 Then result.Add(New PointF(CSng(sx / n), CSng(sy / n)))
            Next
            Return result
        End Function

        Private Shared Function MeanNeighbourDistance(Grid As List(Of PointF), Layout As Size) As Double
            Dim distances As New List(Of Double)
            For r As Integer = 0 To Layout.Height - 1
                For c As Integer = 0 To Layout.Width - 1
                    Dim p As PointF = Grid(r * Layout.Width + c)
                    If c + 1 < Layout.Width Then distances.Add(Distance(p, Grid(r * Layout.Width + c + 1)))
                    If r + 1 < Layout.Height Then distances.Add(Distance(p, Grid((r + 1) * Layout.Width + c)))
                Next
            Next
            Return If(distances.Count = 0, 0, distances.Average())
        End Function

        Private Shared Function Distance(A As PointF, B As PointF) As Double
            Return Math.Sqrt((A.X - B.X) ^ 2 + (A.Y - B.Y) ^ 2)
        End Function

        ''' <summary>
        ''' K1 of r_observed = r_ideal (1 + K1 r_ideal^2), radii normalised by the half diagonal of the
        ''' grid, against the ideal square grid of the measured spacing around the centre.
        ''' </summary>
        Private Shared Function RadialDistortion(Grid As List(Of PointF), Layout As Size, Centre As PointF, Spacing As Double) As Double
            Dim norm As Double = Spacing * Math.Sqrt(Layout.Width ^ 2 + Layout.Height ^ 2) / 2
            If norm <= 0 Then Return 0
            Dim num As Double = 0, den As Double = 0
            For r As Integer = 0 To Layout.Height - 1
                For c As Integer = 0 To Layout.Width - 1
                    Dim ix As Double = (c - (Layout.Width - 1) / 2.0) * Spacing / norm
                    Dim iy As Double = (r - (Layout.Height - 1) / 2.0) * Spacing / norm
                    Dim ru As Double = Math.Sqrt(ix * ix + iy * iy)
                    Dim p As PointF = Grid(r * Layout.Width + c)
                    Dim rd As Double = Distance(p, Centre) / norm
                    num += (rd - ru) * ru * ru * ru
                    den += ru ^ 6
                Next
            Next
            Return If(den = 0, 0, num / den)
        End Function

    End Class

End Namespace
