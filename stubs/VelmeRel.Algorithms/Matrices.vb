' Stand-in for the maker's VelmeRel.Algorithms image matrices (not served by any registry): 16-bit
' intensity images, 8-bit images, and Single grids (phase, amplitude, heights) in which NaN marks a
' pixel without data. Each carries its metadata and its lateral resolution.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms

    ''' <summary>What a fringe image of an acquisition shows.</summary>
    Public Enum FringeType_t
        FT_NONE
        target
        binary
        graycode
        sinusoidal
        blank
    End Enum

    ''' <summary>A matrix of 16-bit values, row by row (Item(row, col)).</summary>
    Public Class Matrix16
        Protected mData As UShort(,)

        Public Sub New()
            Me.New(0, 0)
        End Sub

        Public Sub New(Width As Integer, Height As Integer)
            mData = New UShort(Math.Max(0, Height) - 1, Math.Max(0, Width) - 1) {}
        End Sub

        ''' <summary>A copy of Other (values, valid bits, metadata, resolution).</summary>
        Public Sub New(Other As Matrix16)
            mData = DirectCast(Other.mData.Clone(), UShort(,))
            ValidBits = Other.ValidBits
            metadata = New AcquisitionInfo(Other.metadata)
            lres = If(Other.lres Is Nothing, Nothing, New SizeF_w_length(Other.lres))
        End Sub

        ''' <summary>The significant bits of each value (12 for a 12-bit camera).</summary>
        Public Property ValidBits As Integer = 16
        Public Property metadata As New AcquisitionInfo
        ''' <summary>The size of one pixel on the part (Nothing when unknown).</summary>
        Public Property lres As SizeF_w_length

        Default Public Property Item(Row As Integer, Col As Integer) As UShort
            Get
                Return mData(Row, Col)
            End Get
            Set(value As UShort)
                mData(Row, Col) = value
            End Set
        End Property

        Public ReadOnly Property rows As Integer
            Get
                Return mData.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property cols As Integer
            Get
                Return mData.GetLength(1)
            End Get
        End Property

        Public ReadOnly Property size As Size
            Get
                Return New Size(cols, rows)
            End Get
        End Property

        ''' <summary>The full-scale value, 2^ValidBits - 1.</summary>
        Public ReadOnly Property full_scale As Integer
            Get
                Return (1 << ValidBits) - 1
            End Get
        End Property

        Public Function max() As UShort
            Dim m As UShort = 0
            For Each v As UShort In mData
                If v > m Then m = v
            Next
            Return m
        End Function

        Public Function min() As UShort
            Dim m As UShort = UShort.MaxValue
            For Each v As UShort In mData
                If v < m Then m = v
            Next
            Return If(mData.Length = 0, CUShort(0), m)
        End Function

        ''' <summary>Adds Other pixel by pixel, limited to the full-scale value.</summary>
        Public Sub bounded_add(Other As Matrix16)
            If Other.size <> size Then Throw New ArgumentException("The matrices differ in size.")
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    mData(r, c) = CUShort(Math.Min(full_scale, CInt(mData(r, c)) + Other.mData(r, c)))
                Next
            Next
        End Sub

        ''' <summary>A grey 32-bit bitmap of the values scaled to 8 bits by ValidBits.</summary>
        Public Function make_bitmap() As Bitmap
            Return MakeBitmap(False)
        End Function

        ''' <summary>As make_bitmap, with saturated pixels red and dark (zero) pixels blue, as a camera view shows them.</summary>
        Public Function make_camera_bitmap() As Bitmap
            Return MakeBitmap(True)
        End Function

        Private Function MakeBitmap(Colored As Boolean) As Bitmap
            Dim bytes(rows * cols * 4 - 1) As Byte
            Dim shift As Integer = Math.Max(0, ValidBits - 8)
            Dim i As Integer = 0
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    Dim v As Integer = mData(r, c)
                    Dim g As Byte = CByte(Math.Min(255, v >> shift))
                    bytes(i) = g : bytes(i + 1) = g : bytes(i + 2) = g : bytes(i + 3) = 255
                    If Colored AndAlso v >= full_scale Then bytes(i) = 0 : bytes(i + 1) = 0 : bytes(i + 2) = 255
                    If Colored AndAlso v = 0 Then bytes(i) = 255 : bytes(i + 1) = 0 : bytes(i + 2) = 0
                    i += 4
                Next
            Next
            Return Grids.BitmapFromBGRA(bytes, cols, rows)
        End Function

        ''' <summary>The bright spots: 8-connected pixels between the thresholds whose bounds lie within the sizes.</summary>
        Public Function find_blobs(Settings As BlobDetectionSettings) As BlobDetectionResult
            Dim w As Integer = cols, h As Integer = rows
            Dim seen(h - 1, w - 1) As Boolean
            Dim result As New BlobDetectionResult
            Dim stack As New Stack(Of Point)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    If seen(y, x) OrElse Not Settings.Inside(mData(y, x)) Then Continue For
                    Dim left As Integer = x, right As Integer = x, top As Integer = y, bottom As Integer = y
                    seen(y, x) = True
                    stack.Push(New Point(x, y))
                    While stack.Count > 0
                        Dim p As Point = stack.Pop()
                        left = Math.Min(left, p.X) : right = Math.Max(right, p.X) : top = Math.Min(top, p.Y) : bottom = Math.Max(bottom, p.Y)
                        For dy As Integer = -1 To 1
                            For dx As Integer = -1 To 1
                                Dim nx As Integer = p.X + dx, ny As Integer = p.Y + dy
                                If nx < 0 OrElse ny < 0 OrElse nx >= w OrElse ny >= h OrElse seen(ny, nx) Then Continue For
                                If Not Settings.Inside(mData(ny, nx)) Then Continue For
                                seen(ny, nx) = True
                                stack.Push(New Point(nx, ny))
                            Next
                        Next
                    End While
                    Dim bounds As New Rectangle(left, top, right - left + 1, bottom - top + 1)
                    If bounds.Width < Settings.MinimumSize.Width OrElse bounds.Height < Settings.MinimumSize.Height Then Continue For
                    If bounds.Width > Settings.MaximumSize.Width OrElse bounds.Height > Settings.MaximumSize.Height Then Continue For
                    If left < Settings.BorderExclusion OrElse top < Settings.BorderExclusion OrElse right >= w - Settings.BorderExclusion OrElse bottom >= h - Settings.BorderExclusion Then Continue For
                    result.Blobs.Add(New Blob(bounds))
                Next
            Next
            Return result
        End Function

        ''' <summary>A copy of the values, row after row.</summary>
        Public ReadOnly Property data As UShort()
            Get
                Dim flat(mData.Length - 1) As UShort
                Buffer.BlockCopy(mData, 0, flat, 0, mData.Length * 2)
                Return flat
            End Get
        End Property

        Friend ReadOnly Property Values2D As UShort(,)
            Get
                Return mData
            End Get
        End Property
    End Class

    ''' <summary>A camera image: 16-bit intensities with the fringe type of the frame.</summary>
    Public Class Intensity16
        Inherits Matrix16

        Public Sub New()
        End Sub

        Public Sub New(Width As Integer, Height As Integer)
            MyBase.New(Width, Height)
        End Sub

        Public Sub New(Other As Intensity16)
            MyBase.New(Other)
            fringetype = Other.fringetype
        End Sub

        ''' <summary>The part of Other inside Area (limited to Other's bounds).</summary>
        Public Sub New(Other As Intensity16, Area As Rectangle)
            MyBase.New(Other)
            fringetype = Other.fringetype
            Area.Intersect(New Rectangle(Point.Empty, Other.size))
            mData = New UShort(Area.Height - 1, Area.Width - 1) {}
            For r As Integer = 0 To Area.Height - 1
                For c As Integer = 0 To Area.Width - 1
                    mData(r, c) = Other.Values2D(Area.Y + r, Area.X + c)
                Next
            Next
        End Sub

        ''' <summary>Pixels given row by row (Width × Height values); Copy is kept for the callers' form: the values are always copied.</summary>
        Public Sub New(Pixels As UShort(), Width As Integer, Height As Integer, Copy As Boolean)
            MyBase.New(Width, Height)
            If Pixels.Length < Width * Height Then Throw New ArgumentException("Fewer pixels than Width × Height.")
            Buffer.BlockCopy(Pixels, 0, mData, 0, Width * Height * 2)
            ValidBits = 16
            Dim m As Integer = max()
            ValidBits = Math.Max(8, CInt(Math.Ceiling(Math.Log(m + 1, 2))))
        End Sub

        ''' <summary>A 16-bit copy of an 8-bit image (values unchanged, 8 valid bits).</summary>
        Public Sub New(Image As MatrixByte)
            MyBase.New(Image.cols, Image.rows)
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    mData(r, c) = Image(r, c)
                Next
            Next
            ValidBits = 8
        End Sub

        ''' <summary>The brightness of a bitmap (the mean of red, green and blue), 8 valid bits.</summary>
        Public Sub New(Image As Bitmap)
            MyBase.New(Image.Width, Image.Height)
            Dim bytes As Byte() = Grids.BGRAFromBitmap(Image)
            Dim i As Integer = 0
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    mData(r, c) = CUShort((CInt(bytes(i)) + bytes(i + 1) + bytes(i + 2)) \ 3)
                    i += 4
                Next
            Next
            ValidBits = 8
        End Sub

        Public Property fringetype As FringeType_t = FringeType_t.FT_NONE

        ''' <summary>The pixel-by-pixel mean of equally sized images (metadata of the first).</summary>
        Public Shared Function matrix_mean(Images As List(Of Intensity16)) As Intensity16
            If Images Is Nothing OrElse Images.Count = 0 Then Throw New ArgumentException("No images to average.")
            Dim result As New Intensity16(Images(0))
            For r As Integer = 0 To result.rows - 1
                For c As Integer = 0 To result.cols - 1
                    Dim sum As Double = 0
                    For Each image As Intensity16 In Images
                        sum += image.Values2D(r, c)
                    Next
                    result.mData(r, c) = CUShort(Math.Round(sum / Images.Count))
                Next
            Next
            Return result
        End Function

        ''' <summary>Rotates the image clockwise by Degrees (a multiple of 90).</summary>
        Public Sub rotate(Degrees As Integer)
            Dim turns As Integer = (((Degrees \ 90) Mod 4) + 4) Mod 4
            For t As Integer = 1 To turns
                Dim h As Integer = rows, w As Integer = cols
                Dim turned(w - 1, h - 1) As UShort
                For r As Integer = 0 To h - 1
                    For c As Integer = 0 To w - 1
                        turned(c, h - 1 - r) = mData(r, c)
                    Next
                Next
                mData = turned
            Next
        End Sub

        ''' <summary>Replaces each value v by full scale - v.</summary>
        Public Sub invert()
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    mData(r, c) = CUShort(Math.Max(0, full_scale - mData(r, c)))
                Next
            Next
        End Sub
    End Class

    ''' <summary>An 8-bit image, row by row.</summary>
    Public Class MatrixByte
        Private mData As Byte(,)

        ''' <summary>Pixels given row by row; the values are copied.</summary>
        Public Sub New(Pixels As Byte(), Width As Integer, Height As Integer, Copy As Boolean)
            mData = New Byte(Height - 1, Width - 1) {}
            Buffer.BlockCopy(Pixels, 0, mData, 0, Width * Height)
        End Sub

        ''' <summary>An 8-bit image of Image, scaled down by its valid bits.</summary>
        Public Sub New(Image As Matrix16)
            mData = New Byte(Image.rows - 1, Image.cols - 1) {}
            Dim shift As Integer = Math.Max(0, Image.ValidBits - 8)
            For r As Integer = 0 To Image.rows - 1
                For c As Integer = 0 To Image.cols - 1
                    mData(r, c) = CByte(Math.Min(255, Image(r, c) >> shift))
                Next
            Next
        End Sub

        ''' <summary>The value crop gives the pixels outside its area.</summary>
        Public Property maskval As Byte

        Default Public ReadOnly Property Item(Row As Integer, Col As Integer) As Byte
            Get
                Return mData(Row, Col)
            End Get
        End Property

        Public ReadOnly Property rows As Integer
            Get
                Return mData.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property cols As Integer
            Get
                Return mData.GetLength(1)
            End Get
        End Property

        ''' <summary>The pixels as a .NET matrix (row, column).</summary>
        Public ReadOnly Property byte_matrix As Byte(,)
            Get
                Return mData
            End Get
        End Property

        ''' <summary>The pixels as a .NET matrix (row, column), a copy when Copy is True.</summary>
        Public Function [get](Copy As Boolean) As Byte(,)
            Return If(Copy, DirectCast(mData.Clone(), Byte(,)), mData)
        End Function

        ''' <summary>The native (.NET) matrix of the pixels, a copy when Copy is True.</summary>
        Public Function non(Copy As Boolean) As Byte(,)
            Return [get](Copy)
        End Function

        ''' <summary>Sets every pixel outside Area (normalized to this image) to maskval; the size stays.</summary>
        Public Sub crop(Area As NormalizedRectangle)
            Dim keep As Rectangle = Area.AbsoluteRectangle(New Size(cols, rows))
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    If Not keep.Contains(c, r) Then mData(r, c) = maskval
                Next
            Next
        End Sub
    End Class

    ''' <summary>A grid of Single values (NaN: no data), row by row.</summary>
    Public Class MatrixSingle
        Protected mData As Single(,)

        Public Sub New()
            Me.New(0, 0)
        End Sub

        Public Sub New(Width As Integer, Height As Integer)
            mData = New Single(Math.Max(0, Height) - 1, Math.Max(0, Width) - 1) {}
        End Sub

        Public Sub New(Other As MatrixSingle)
            mData = DirectCast(Other.mData.Clone(), Single(,))
            metadata = New AcquisitionInfo(Other.metadata)
            lres = If(Other.lres Is Nothing, Nothing, New SizeF_w_length(Other.lres))
        End Sub

        Public Sub New(Values As Single(,))
            mData = Values
        End Sub

        Public Property metadata As New AcquisitionInfo
        ''' <summary>The size of one pixel on the part (Nothing when unknown).</summary>
        Public Property lres As SizeF_w_length

        Default Public Property Item(Row As Integer, Col As Integer) As Single
            Get
                Return mData(Row, Col)
            End Get
            Set(value As Single)
                mData(Row, Col) = value
            End Set
        End Property

        Public ReadOnly Property rows As Integer
            Get
                Return mData.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property cols As Integer
            Get
                Return mData.GetLength(1)
            End Get
        End Property

        Public ReadOnly Property size As Size
            Get
                Return New Size(cols, rows)
            End Get
        End Property

        ''' <summary>The values (row, column); changes show in this matrix.</summary>
        Public Property values As Single(,)
            Get
                Return mData
            End Get
            Set(value As Single(,))
                mData = value
            End Set
        End Property

        ''' <summary>The values that are not NaN.</summary>
        Public Function valid_values() As IEnumerable(Of Single)
            Return mData.Cast(Of Single)().Where(Function(v) Not Single.IsNaN(v))
        End Function

        ''' <summary>A copy of the part inside Area (limited to these bounds).</summary>
        Public Function crop(Area As Rectangle) As MatrixSingle
            Dim copy As MatrixSingle = DirectCast(MemberwiseClone(), MatrixSingle)
            copy.mData = Grids.Crop(mData, Area)
            copy.metadata = New AcquisitionInfo(metadata)
            Return copy
        End Function
    End Class

    ''' <summary>A height (displacement) map in one length unit.</summary>
    Public Class Displacement
        Inherits MatrixSingle

        Public Sub New()
        End Sub

        Public Sub New(Width As Integer, Height As Integer, Unit As units.length)
            MyBase.New(Width, Height)
            Me.unit = Unit
        End Sub

        Public Sub New(Other As Displacement)
            MyBase.New(Other)
            unit = Other.unit
        End Sub

        Public Sub New(Values As Single(,), Unit As units.length)
            MyBase.New(Values)
            Me.unit = Unit
        End Sub

        Public Property unit As units.length = units.length.micron()

        ''' <summary>The heights converted to Target (a new map).</summary>
        Public Function val_as(Target As units.length) As Displacement
            Dim result As New Displacement(Me)
            If Target = unit Then Return result
            Dim f As Double = unit.convert(1, Target)
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    result.mData(r, c) = CSng(mData(r, c) * f)
                Next
            Next
            result.unit = Target
            Return result
        End Function
    End Class

    ''' <summary>The limits of find_blobs: the value range of blob pixels and the blob sizes accepted.</summary>
    Public Class BlobDetectionSettings
        Public Sub New(LowThreshold As Double, HighThreshold As Double, MinimumSize As Size, MaximumSize As Size, BorderExclusion As Integer)
            Me.LowThreshold = LowThreshold
            Me.HighThreshold = HighThreshold
            Me.MinimumSize = MinimumSize
            Me.MaximumSize = MaximumSize
            Me.BorderExclusion = BorderExclusion
        End Sub

        Public Property LowThreshold As Double
        Public Property HighThreshold As Double
        Public Property MinimumSize As Size
        Public Property MaximumSize As Size
        ''' <summary>Blobs closer than this many pixels to the border are left out.</summary>
        Public Property BorderExclusion As Integer

        Friend Function Inside(Value As Integer) As Boolean
            Return Value >= LowThreshold AndAlso Value <= HighThreshold
        End Function
    End Class

    ''' <summary>The limits of a blob (defect) analysis of a height map, in pixels.</summary>
    Public Class BlobAnalysisSettings
        ''' <summary>Pixels closer than this are one blob.</summary>
        Public Property BlobDiscontinuityDistance As Integer = 2
        Public Property MinimumBlobHeight As Integer = 3
        Public Property MinimumBlobWidth As Integer = 3
        Public Property MinimumBlobPixels As Integer = 10
    End Class

    Public Class Blob
        Public Sub New(Boundaries As Rectangle)
            Me.Boundaries = Boundaries
        End Sub
        Public ReadOnly Property Boundaries As Rectangle
    End Class

    Public Class BlobDetectionResult
        Public ReadOnly Property Blobs As New List(Of Blob)
    End Class

    ''' <summary>Grid and bitmap helpers shared by the matrices and files.</summary>
    Friend NotInheritable Class Grids
        Private Sub New()
        End Sub

        Public Shared Function Crop(Of T)(Data As T(,), Area As Rectangle) As T(,)
            Area.Intersect(New Rectangle(0, 0, Data.GetLength(1), Data.GetLength(0)))
            Dim result(Area.Height - 1, Area.Width - 1) As T
            For r As Integer = 0 To Area.Height - 1
                For c As Integer = 0 To Area.Width - 1
                    result(r, c) = Data(Area.Y + r, Area.X + c)
                Next
            Next
            Return result
        End Function

        Public Shared Function BitmapFromBGRA(Bytes As Byte(), Width As Integer, Height As Integer) As Bitmap
            Dim bmp As New Bitmap(Math.Max(1, Width), Math.Max(1, Height), PixelFormat.Format32bppArgb)
            If Width = 0 OrElse Height = 0 Then Return bmp
            Dim data As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To Height - 1
                    Marshal.Copy(Bytes, y * Width * 4, data.Scan0 + y * data.Stride, Width * 4)
                Next
            Finally
                bmp.UnlockBits(data)
            End Try
            Return bmp
        End Function

        Public Shared Function BGRAFromBitmap(Image As Bitmap) As Byte()
            Dim bytes(Image.Width * Image.Height * 4 - 1) As Byte
            Dim data As System.Drawing.Imaging.BitmapData = Image.LockBits(New Rectangle(0, 0, Image.Width, Image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To Image.Height - 1
                    Marshal.Copy(data.Scan0 + y * data.Stride, bytes, y * Image.Width * 4, Image.Width * 4)
                Next
            Finally
                Image.UnlockBits(data)
            End Try
            Return bytes
        End Function
    End Class

End Namespace
