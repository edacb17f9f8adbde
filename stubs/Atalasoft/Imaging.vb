' Stand-in for Atalasoft DotImage's image classes (Atalasoft.Imaging, .Codec, .Memory): not served by any
' registry. An AtalaImage holds its pixels in one unmanaged buffer that a camera driver may write into.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports GdiFormat = System.Drawing.Imaging.PixelFormat

Namespace Atalasoft.Imaging

    ''' <summary>
    ''' Pixel layouts. Each value equals the System.Drawing.Imaging.PixelFormat of the same layout, so a
    ''' format handed on as an Integer (CType(2498570, PixelFormat) is Pixel32bppBgra) reads either way.
    ''' </summary>
    Public Enum PixelFormat
        Pixel8bppGrayscale = GdiFormat.Format8bppIndexed
        Pixel16bppGrayscale = GdiFormat.Format16bppGrayScale
        Pixel24bppBgr = GdiFormat.Format24bppRgb
        Pixel32bppBgra = GdiFormat.Format32bppArgb
    End Enum

    Public Delegate Sub ProgressEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An image whose rows lie RowStride bytes apart in one buffer (PixelMemory.PixelDataFromPixelMemory).
    ''' Grayscale is 8 or 16 bits (little-endian, full range); colour is BGR or BGRA.
    ''' </summary>
    Public Class AtalaImage
        Implements IDisposable

        Private mWidth, mHeight, mStride As Integer
        Private mFormat As PixelFormat
        Private mBits As IntPtr
        ' A 32-bit copy for painting (GDI+ on Mono neither draws 24-bit bitmaps over outside memory nor sees
        ' later writes to such memory).
        Private mView As Bitmap

        Public Sub New(width As Integer, height As Integer, pixelFormat As PixelFormat, fillColor As Color)
            Allocate(width, height, pixelFormat)
            Fill(fillColor)
        End Sub

        Private Sub New(width As Integer, height As Integer, pixelFormat As PixelFormat)
            Allocate(width, height, pixelFormat)
        End Sub

        Private Sub Allocate(width As Integer, height As Integer, pixelFormat As PixelFormat)
            If width <= 0 OrElse height <= 0 Then Throw New ArgumentException("The image size must be positive.")
            If Not [Enum].IsDefined(GetType(PixelFormat), pixelFormat) Then Throw New ArgumentException("Unsupported pixel format " & CInt(pixelFormat) & ".")
            mWidth = width
            mHeight = height
            mFormat = pixelFormat
            mStride = ((width * BitsPerPixel + 31) \ 32) * 4
            mBits = Marshal.AllocHGlobal(mStride * height)
        End Sub

        ''' <summary>Grayscale and BGR take the colour's luminance or channels weighted by its alpha.</summary>
        Private Sub Fill(c As Color)
            Dim row(mStride - 1) As Byte
            Dim gray As Integer = ((CInt(c.R) * 299 + CInt(c.G) * 587 + CInt(c.B) * 114) \ 1000) * c.A \ 255
                For x As Integer = 0 To mWidth - 1
                Select Case mFormat
                    Case PixelFormat.Pixel8bppGrayscale
                        row(x) = CByte(gray)
                    Case PixelFormat.Pixel16bppGrayscale
                        row(2 * x) = CByte(gray) : row(2 * x + 1) = CByte(gray)
                    Case PixelFormat.Pixel24bppBgr
                        row(3 * x) = CByte(CInt(c.B) * c.A \ 255) : row(3 * x + 1) = CByte(CInt(c.G) * c.A \ 255) : row(3 * x + 2) = CByte(CInt(c.R) * c.A \ 255)
                    Case Else
                        row(4 * x) = c.B : row(4 * x + 1) = c.G : row(4 * x + 2) = c.R : row(4 * x + 3) = c.A
                End Select
            Next
            For y As Integer = 0 To mHeight - 1
                Marshal.Copy(row, 0, IntPtr.Add(mBits, y * mStride), mStride)
            Next
        End Sub

        ''' <summary>An 8-bit indexed bitmap with a gray palette becomes 8-bit grayscale; others BGRA or BGR.</summary>
        Public Shared Function FromBitmap(bitmap As Bitmap) As AtalaImage
            If bitmap Is Nothing Then Throw New ArgumentNullException("bitmap")
            Dim img As AtalaImage
            If bitmap.PixelFormat = GdiFormat.Format8bppIndexed AndAlso IsGrayPalette(bitmap.Palette) Then
                img = New AtalaImage(bitmap.Width, bitmap.Height, PixelFormat.Pixel8bppGrayscale)
                Dim data As BitmapData = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), ImageLockMode.ReadOnly, GdiFormat.Format8bppIndexed)
                Try
                    CopyRows(data.Scan0, data.Stride, img.mBits, img.mStride, img.mWidth, img.mHeight)
                Finally
                    bitmap.UnlockBits(data)
                End Try
            Else
                img = New AtalaImage(bitmap.Width, bitmap.Height, If(Image.IsAlphaPixelFormat(bitmap.PixelFormat), PixelFormat.Pixel32bppBgra, PixelFormat.Pixel24bppBgr))
                Using argb As New Bitmap(bitmap.Width, bitmap.Height, GdiFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(argb)
                        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        g.DrawImage(bitmap, New Rectangle(0, 0, img.mWidth, img.mHeight), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel)
                    End Using
                    img.CopyFromArgb(argb)
                End Using
            End If
            Return img
        End Function

        Private Shared Function IsGrayPalette(palette As ColorPalette) As Boolean
            For i As Integer = 0 To palette.Entries.Length - 1
                Dim c As Color = palette.Entries(i)
                If c.R <> i OrElse c.G <> i OrElse c.B <> i Then Return False
            Next
            Return palette.Entries.Length > 0
        End Function

        Private Shared Sub CopyRows(source As IntPtr, sourceStride As Integer, target As IntPtr, targetStride As Integer, rowBytes As Integer, rows As Integer)
            Dim row(rowBytes - 1) As Byte
            For y As Integer = 0 To rows - 1
                Marshal.Copy(IntPtr.Add(source, y * sourceStride), row, 0, rowBytes)
                Marshal.Copy(row, 0, IntPtr.Add(target, y * targetStride), rowBytes)
            Next
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return mWidth
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return mHeight
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return New Size(mWidth, mHeight)
            End Get
        End Property

        Public ReadOnly Property RowStride As Integer
            Get
                Return mStride
            End Get
        End Property

        Public ReadOnly Property PixelFormat As PixelFormat
            Get
                Return mFormat
            End Get
        End Property

        Private ReadOnly Property BitsPerPixel As Integer
            Get
                Return Image.GetPixelFormatSize(CType(mFormat, GdiFormat))
            End Get
        End Property

        Friend ReadOnly Property Scan0 As IntPtr
            Get
                If mBits = IntPtr.Zero Then Throw New ObjectDisposedException("AtalaImage")
                Return mBits
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return mBits = IntPtr.Zero
            End Get
        End Property

        ''' <summary>A copy of the pixels as a 32-bit ARGB bitmap; 16-bit grayscale shows its high byte.</summary>
        Public Function GetBitmap() As Bitmap
            If IsDisposed Then Throw New ObjectDisposedException("AtalaImage")
            Dim argb As New Bitmap(mWidth, mHeight, GdiFormat.Format32bppArgb)
            WriteArgb(argb)
            Return argb
        End Function

        ''' <summary>The bitmap a viewer paints, refreshed from the pixels on each call; Nothing once disposed.</summary>
        Friend Function DisplayBitmap() As Bitmap
            If IsDisposed Then Return Nothing
            If mView Is Nothing Then mView = New Bitmap(mWidth, mHeight, GdiFormat.Format32bppArgb)
            WriteArgb(mView)
            Return mView
        End Function

        ''' <summary>
        ''' Runs a drawing on the pixels (through a 32-bit copy, which every GDI+ draws on). A grayscale image
        ''' first becomes 24-bit BGR in a new buffer, gray kept, so that coloured overlays survive: RowStride,
        ''' PixelFormat and the pixel memory change then.
        ''' </summary>
        Friend Sub Draw(drawing As Action(Of Graphics))
            If IsDisposed Then Throw New ObjectDisposedException("AtalaImage")
            Using argb As Bitmap = GetBitmap()
                Using g As Graphics = Graphics.FromImage(argb)
                    drawing(g)
                End Using
                If mFormat = PixelFormat.Pixel8bppGrayscale OrElse mFormat = PixelFormat.Pixel16bppGrayscale Then
                    Dim oldBits As IntPtr = mBits
                    ReleaseView()
                    Allocate(mWidth, mHeight, PixelFormat.Pixel24bppBgr)
                    Marshal.FreeHGlobal(oldBits)
                End If
                CopyFromArgb(argb)
            End Using
        End Sub

        ''' <summary>Writes the pixels into a 32-bit ARGB bitmap of this size.</summary>
        Private Sub WriteArgb(argb As Bitmap)
            Dim data As BitmapData = argb.LockBits(New Rectangle(0, 0, mWidth, mHeight), ImageLockMode.WriteOnly, GdiFormat.Format32bppArgb)
            Try
                Dim source(mStride - 1) As Byte
                Dim target(4 * mWidth - 1) As Byte
                For y As Integer = 0 To mHeight - 1
                    Marshal.Copy(IntPtr.Add(mBits, y * mStride), source, 0, mStride)
                    For x As Integer = 0 To mWidth - 1
                        Select Case mFormat
                            Case PixelFormat.Pixel8bppGrayscale
                                target(4 * x) = source(x) : target(4 * x + 1) = source(x) : target(4 * x + 2) = source(x) : target(4 * x + 3) = 255
                            Case PixelFormat.Pixel16bppGrayscale
                                Dim gray As Byte = source(2 * x + 1)
                                target(4 * x) = gray : target(4 * x + 1) = gray : target(4 * x + 2) = gray : target(4 * x + 3) = 255
                            Case PixelFormat.Pixel24bppBgr
                                target(4 * x) = source(3 * x) : target(4 * x + 1) = source(3 * x + 1) : target(4 * x + 2) = source(3 * x + 2) : target(4 * x + 3) = 255
                            Case Else
                                Array.Copy(source, 4 * x, target, 4 * x, 4)
                        End Select
                    Next
                    Marshal.Copy(target, 0, IntPtr.Add(data.Scan0, y * data.Stride), target.Length)
                Next
            Finally
                argb.UnlockBits(data)
            End Try
        End Sub

        ''' <summary>Takes the pixels of a 32-bit ARGB bitmap of this size into this 24- or 32-bit image.</summary>
        Private Sub CopyFromArgb(argb As Bitmap)
            Dim data As BitmapData = argb.LockBits(New Rectangle(0, 0, mWidth, mHeight), ImageLockMode.ReadOnly, GdiFormat.Format32bppArgb)
            Try
                Dim source(4 * mWidth - 1) As Byte
                Dim target(mStride - 1) As Byte
                For y As Integer = 0 To mHeight - 1
                    Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), source, 0, source.Length)
                    If mFormat = PixelFormat.Pixel32bppBgra Then
                        Array.Copy(source, target, source.Length)
                    Else
                        For x As Integer = 0 To mWidth - 1
                            target(3 * x) = source(4 * x) : target(3 * x + 1) = source(4 * x + 1) : target(3 * x + 2) = source(4 * x + 2)
                        Next
                    End If
                    Marshal.Copy(target, 0, IntPtr.Add(mBits, y * mStride), mStride)
                Next
            Finally
                argb.UnlockBits(data)
            End Try
        End Sub

        ''' <summary>Writes the image with the encoder's file format.</summary>
        Public Sub Save(fileName As String, encoder As Codec.ImageEncoder, progress As ProgressEventHandler)
            If encoder Is Nothing Then Throw New ArgumentNullException("encoder")
            Using bmp As Bitmap = GetBitmap()
                bmp.Save(fileName, encoder.Format)
            End Using
            If progress IsNot Nothing Then progress(Me, EventArgs.Empty)
        End Sub

        Private Sub ReleaseView()
            If mView IsNot Nothing Then mView.Dispose()
            mView = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ReleaseView()
            If mBits <> IntPtr.Zero Then Marshal.FreeHGlobal(mBits)
            mBits = IntPtr.Zero
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overrides Sub Finalize()
            If mBits <> IntPtr.Zero Then Marshal.FreeHGlobal(mBits)
            mBits = IntPtr.Zero
        End Sub
    End Class

End Namespace

Namespace Atalasoft.Imaging.Codec

    Public MustInherit Class ImageEncoder
        Friend ReadOnly Format As ImageFormat

        Friend Sub New(format As ImageFormat)
            Me.Format = format
        End Sub
    End Class

    Public Class PngEncoder
        Inherits ImageEncoder

        Public Sub New()
            MyBase.New(ImageFormat.Png)
        End Sub
    End Class

End Namespace

Namespace Atalasoft.Imaging.Memory

    Public NotInheritable Class PixelMemory
        Private Sub New()
        End Sub

        ''' <summary>The address of the image's first row; rows follow RowStride bytes apart.</summary>
        Public Shared Function PixelDataFromPixelMemory(image As AtalaImage) As IntPtr
            Return image.Scan0
        End Function
    End Class

End Namespace
