' Part of the VelmeRel.PartTracking stand-in: the grey image the model finder, focus measure and code reader
' work on, with the normalised cross-correlation search.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports VelmeRel.Algorithms

Namespace VelmeRel.PartTracking

    Friend Class GrayImage
        Public ReadOnly Width As Integer
        Public ReadOnly Height As Integer
        Public ReadOnly Pixels As Single()
        ''' <summary>Border around a synthetic shape, not part of the model itself.</summary>
        Public Margin As Integer

        Public Sub New(Width As Integer, Height As Integer)
            Me.Width = Width
            Me.Height = Height
            Pixels = New Single(Width * Height - 1) {}
        End Sub

        Default Public Property Item(x As Integer, y As Integer) As Single
            Get
                Return Pixels(y * Width + x)
            End Get
            Set(value As Single)
                Pixels(y * Width + x) = value
            End Set
        End Property

        Public Shared Function FromByteMatrix(m As Byte(,)) As GrayImage
            Dim g As New GrayImage(m.GetLength(1), m.GetLength(0))
            For y = 0 To g.Height - 1
                For x = 0 To g.Width - 1
                    g(x, y) = m(y, x)
                Next
            Next
            Return g
        End Function

        Public Shared Function FromBytes(Size As Size, Bytes As Byte()) As GrayImage
            Dim g As New GrayImage(Size.Width, Size.Height)
            For i = 0 To g.Pixels.Length - 1
                g.Pixels(i) = Bytes(i)
            Next
            Return g
        End Function

        Public Function ToBytes() As Byte()
            Return Pixels.Select(Function(p) CByte(Math.Max(0, Math.Min(255, p)))).ToArray()
        End Function

        Public Shared Function FromIntensity(Image As Matrix16) As GrayImage
            Dim g As New GrayImage(Image.cols, Image.rows)
            For y = 0 To g.Height - 1
                For x = 0 To g.Width - 1
                    g(x, y) = Image(y, x)
                Next
            Next
            Return g
        End Function

        ''' <summary>A Byte(,) matrix, a Bitmap, a Matrix16 (an Intensity16) or a MatrixByte.</summary>
        Public Shared Function FromAny(Image As Object) As GrayImage
            If TypeOf Image Is Byte(,) Then Return FromByteMatrix(DirectCast(Image, Byte(,)))
            If TypeOf Image Is Bitmap Then Return FromBitmap(DirectCast(Image, Bitmap))
            If TypeOf Image Is Matrix16 Then Return FromIntensity(DirectCast(Image, Matrix16))
            If TypeOf Image Is MatrixByte Then Return FromByteMatrix(DirectCast(Image, MatrixByte).byte_matrix)
            Throw New ArgumentException("Unsupported image type " & If(Image Is Nothing, "Nothing", Image.GetType().Name) & ".")
        End Function

        Public Shared Function FromBitmap(b As Bitmap) As GrayImage
            Dim g As New GrayImage(b.Width, b.Height)
            Dim data = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim row(b.Width * 4 - 1) As Byte
            For y = 0 To b.Height - 1
                Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length)
                For x = 0 To b.Width - 1
                    g(x, y) = 0.114F * row(4 * x) + 0.587F * row(4 * x + 1) + 0.299F * row(4 * x + 2)
                Next
            Next
            b.UnlockBits(data)
            Return g
        End Function

        ''' <summary>Grey values scaled to 0..255.</summary>
        Public Function ToBitmap() As Bitmap
            Dim lo = Pixels.Min(), hi = Pixels.Max()
            Dim scale = If(hi > lo, 255.0F / (hi - lo), 0.0F)
            Dim b As New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
            Dim data = b.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Dim row(Width * 4 - 1) As Byte
            For y = 0 To Height - 1
                For x = 0 To Width - 1
                    Dim v = CByte((Me(x, y) - lo) * scale)
                    row(4 * x) = v : row(4 * x + 1) = v : row(4 * x + 2) = v : row(4 * x + 3) = 255
                Next
                Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, row.Length)
            Next
            b.UnlockBits(data)
            Return b
        End Function

        Public Function Crop(r As Rectangle) As GrayImage
            Dim g As New GrayImage(r.Width, r.Height)
            For y = 0 To r.Height - 1
                For x = 0 To r.Width - 1
                    g(x, y) = Me(r.X + x, r.Y + y)
                Next
            Next
            Return g
        End Function

        ''' <summary>Mean of the squared central-difference gradient (Tenengrad focus measure).</summary>
        Public Function MeanSquaredGradient() As Double
            Dim sum As Double, n As Integer
            For y = 1 To Height - 2
                For x = 1 To Width - 2
                    Dim gx = Me(x + 1, y) - Me(x - 1, y), gy = Me(x, y + 1) - Me(x, y - 1)
                    sum += gx * gx + gy * gy
                    n += 1
                Next
            Next
            Return If(n = 0, 0, sum / n)
        End Function

        ''' <summary>A bright ellipse or rectangle of Size on a dark border of a quarter of its size.</summary>
        Public Shared Function Shape(Type As PartTracker.ModelTypeValue, Size As Size) As GrayImage
            Dim m = Math.Max(2, Math.Min(Size.Width, Size.Height) \ 4)
            Dim g As New GrayImage(Size.Width + 2 * m, Size.Height + 2 * m) With {.Margin = m}
            Dim ellipse = Type = PartTracker.ModelTypeValue.Circle OrElse Type = PartTracker.ModelTypeValue.Ellipse
            Dim a = Size.Width / 2.0, b = Size.Height / 2.0
            For y = 0 To Size.Height - 1
                For x = 0 To Size.Width - 1
                    Dim dx = (x + 0.5 - a) / a, dy = (y + 0.5 - b) / b
                    If Not ellipse OrElse dx * dx + dy * dy <= 1 Then g(x + m, y + m) = 255
                Next
            Next
            Return g
        End Function

        Private Function Reduce(f As Integer) As GrayImage
            If f = 1 Then Return Me
            Dim g As New GrayImage(Math.Max(1, Width \ f), Math.Max(1, Height \ f)) With {.Margin = Margin \ f}
            For y = 0 To g.Height - 1
                For x = 0 To g.Width - 1
                    Dim s As Single = 0
                    For j = 0 To f - 1
                        For i = 0 To f - 1
                            s += Me(x * f + i, y * f + j)
                        Next
                    Next
                    g(x, y) = s / (f * f)
                Next
            Next
            Return g
        End Function

        ''' <summary>Where Template matches this image with a normalised cross-correlation of at least MinScore:
        ''' the matched rectangles (less the template margin) and scores, best first, at most Count (0 for all),
        ''' none overlapping an earlier one by more than half. Large images are searched at a reduced scale.</summary>
        Public Function Match(Template As GrayImage, MinScore As Single, Count As Integer) As List(Of KeyValuePair(Of RectangleF, Single))
            Dim f = Math.Max(1, CInt(Math.Ceiling(Math.Max(Width, Height) / 200.0)))
            Dim img = Reduce(f), t = Template.Reduce(f)
            Dim found As New List(Of KeyValuePair(Of RectangleF, Single))
            If t.Width < 2 OrElse t.Height < 2 OrElse t.Width > img.Width OrElse t.Height > img.Height Then Return found
            Dim n = t.Width * t.Height
            Dim tMean = t.Pixels.Average()
            Dim tz = t.Pixels.Select(Function(p) p - tMean).ToArray()
            Dim tNorm = Math.Sqrt(tz.Sum(Function(p) CDbl(p) * p))
            If tNorm = 0 Then Return found
            Dim candidates As New List(Of Tuple(Of Integer, Integer, Single))
            For y = 0 To img.Height - t.Height
                For x = 0 To img.Width - t.Width
                    Dim sum As Double = 0, sum2 As Double = 0, cross As Double = 0
                    For j = 0 To t.Height - 1
                        Dim row = (y + j) * img.Width + x, trow = j * t.Width
                        For i = 0 To t.Width - 1
                            Dim v = img.Pixels(row + i)
                            sum += v : sum2 += v * v : cross += v * tz(trow + i)
                        Next
                    Next
                    Dim var = sum2 - sum * sum / n
                    If var <= 0 Then Continue For
                    Dim score = CSng(cross / (Math.Sqrt(var) * tNorm))
                    If score >= MinScore Then candidates.Add(Tuple.Create(x, y, score))
                Next
            Next
            Dim m = Template.Margin
            For Each c In candidates.OrderByDescending(Function(k) k.Item3)
                Dim r As New RectangleF(c.Item1 * f + m, c.Item2 * f + m, Template.Width - 2 * m, Template.Height - 2 * m)
                If found.Any(Function(k)
                                 Dim o = RectangleF.Intersect(k.Key, r)
                                 Return o.Width * o.Height > r.Width * r.Height / 2
                             End Function) Then Continue For
                found.Add(New KeyValuePair(Of RectangleF, Single)(r, c.Item3))
                If Count > 0 AndAlso found.Count >= Count Then Exit For
            Next
            Return found
        End Function
    End Class

End Namespace
