' Stand-in for the XY (lens distortion) calibration of the maker's analysis engine
' (VelmeRel.Engine.XYCalibration, not served by any registry): from images of a circle-grid target
' it finds the circle centres, the mean spacing between neighbours in pixels, the principal point
' and scale (CX, CY, FX, FY) and the radial distortion (K1) of a least-squares fit of the ideal
' grid, and gives the map of the pixels that stay inside the undistorted image.
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class XYCalibration

        Public Enum PropertyName
            Coeff_CX
            Coeff_CY
            Coeff_FX
            Coeff_FY
            Coeff_K1
            Coeff_K2
            Coeff_K3
            Coeff_P1
            Coeff_P2
            Width
            Height
            AverageDistanceBetweenCircles
        End Enum

        Private ReadOnly mProperties As New Drivers.DriverProperties("CameraCalibration")
        Private ReadOnly mProjector As New Drivers.DriverProperties("ProjectorCalibration")

        Public Sub New()
            For Each p As PropertyName In [Enum].GetValues(GetType(PropertyName))
                mProperties.define(p.ToString(), 0.0F)
                mProjector.define(p.ToString(), 0.0F)
            Next
        End Sub

        Public Sub New(Other As XYCalibration)
            Me.New()
            For Each p As PropertyName In [Enum].GetValues(GetType(PropertyName))
                mProperties(p).set(Other.mProperties(p).val_obj)
                mProjector(p).set(Other.mProjector(p).val_obj)
            Next
        End Sub

        ''' <summary>The camera coefficients (saved with property_set.to_xml_file).</summary>
        Public ReadOnly Property properties As Drivers.DriverProperties
            Get
                Return mProperties
            End Get
        End Property

        Public ReadOnly Property ProjectorCalibration(Name As PropertyName) As property_item
            Get
                Return mProjector(Name)
            End Get
        End Property

        Private Function Value(Name As PropertyName) As Single
            Return CSng(mProperties(Name).val_obj)
        End Function

        Public ReadOnly Property Coeff_CX As Single
            Get
                Return Value(PropertyName.Coeff_CX)
            End Get
        End Property
        Public ReadOnly Property Coeff_CY As Single
            Get
                Return Value(PropertyName.Coeff_CY)
            End Get
        End Property
        Public ReadOnly Property Coeff_FX As Single
            Get
                Return Value(PropertyName.Coeff_FX)
            End Get
        End Property
        Public ReadOnly Property Coeff_FY As Single
            Get
                Return Value(PropertyName.Coeff_FY)
            End Get
        End Property
        Public ReadOnly Property Coeff_K1 As Single
            Get
                Return Value(PropertyName.Coeff_K1)
            End Get
        End Property
        Public ReadOnly Property Coeff_K2 As Single
            Get
                Return Value(PropertyName.Coeff_K2)
            End Get
        End Property
        Public ReadOnly Property Coeff_K3 As Single
            Get
                Return Value(PropertyName.Coeff_K3)
            End Get
        End Property
        Public ReadOnly Property Coeff_P1 As Single
            Get
                Return Value(PropertyName.Coeff_P1)
            End Get
        End Property
        Public ReadOnly Property Coeff_P2 As Single
            Get
                Return Value(PropertyName.Coeff_P2)
            End Get
        End Property

        ''' <summary>The mean distance between neighbouring circle centres, in pixels.</summary>
        Public ReadOnly Property AverageDistanceBetweenCircles As Single_w_unit
            Get
                Return New Single_w_unit(Value(PropertyName.AverageDistanceBetweenCircles), units.length.none())
            End Get
        End Property

        Private ReadOnly Property ImageSize As Size
            Get
                Return New Size(CInt(Value(PropertyName.Width)), CInt(Value(PropertyName.Height)))
            End Get
        End Property

        ''' <summary>
        ''' Calibrates from the intensity images of a circle grid (Layout circles, Spacing apart). Each
        ''' measurement's first frame is used; the centres of all images go into one fit.
        ''' </summary>
        Public Sub Calibrate(Measurements As List(Of akx_daq), Spacing As Single_w_length, Layout As Size)
            If Measurements Is Nothing OrElse Measurements.Count = 0 Then Throw New ArgumentException("No calibration images.")
            Dim fit As CircleGridFit = CircleGridFit.Fit(Measurements.Select(Function(m) m.intensity(0)).ToList(), Layout)
            mProperties(PropertyName.Width).set(CSng(fit.ImageSize.Width))
            mProperties(PropertyName.Height).set(CSng(fit.ImageSize.Height))
            mProperties(PropertyName.Coeff_CX).set(fit.CX)
            mProperties(PropertyName.Coeff_CY).set(fit.CY)
            mProperties(PropertyName.Coeff_FX).set(fit.FX)
            mProperties(PropertyName.Coeff_FY).set(fit.FY)
            mProperties(PropertyName.Coeff_K1).set(fit.K1)
            mProperties(PropertyName.AverageDistanceBetweenCircles).set(fit.AverageSpacing)
            For Each p As PropertyName In {PropertyName.Coeff_CX, PropertyName.Coeff_CY, PropertyName.Coeff_FX, PropertyName.Coeff_FY, PropertyName.Coeff_K1}
                mProjector(p).set(mProperties(p).val_obj)
            Next
        End Sub

        ''' <summary>Where pixel P of the camera image lies in the undistorted image.</summary>
        Public Function Undistort(P As PointF) As PointF
            Dim cx As Single = Coeff_CX, cy As Single = Coeff_CY
            Dim fx As Single = If(Coeff_FX = 0, 1.0F, Coeff_FX), fy As Single = If(Coeff_FY = 0, 1.0F, Coeff_FY)
            Dim x As Double = (P.X - cx) / fx, y As Double = (P.Y - cy) / fy
            Dim r2 As Double = x * x + y * y
            Dim radial As Double = 1 + Coeff_K1 * r2 + Coeff_K2 * r2 * r2 + Coeff_K3 * r2 * r2 * r2
            Dim ux As Double = x * radial + 2 * Coeff_P1 * x * y + Coeff_P2 * (r2 + 2 * x * x)
            Dim uy As Double = y * radial + Coeff_P1 * (r2 + 2 * y * y) + 2 * Coeff_P2 * x * y
            Return New PointF(CSng(ux * fx + cx), CSng(uy * fy + cy))
        End Function

        ''' <summary>The largest rectangle of camera pixels whose undistorted place stays inside the image.</summary>
        Public ReadOnly Property UndistortExtents As Rectangle
            Get
                Dim size As Size = ImageSize
                If size.Width <= 0 OrElse size.Height <= 0 Then Return Rectangle.Empty
                Dim inside = Function(x As Integer, y As Integer) As Boolean
                                 Dim u As PointF = Undistort(New PointF(x, y))
                                 Return u.X >= 0 AndAlso u.Y >= 0 AndAlso u.X <= size.Width - 1 AndAlso u.Y <= size.Height - 1
                             End Function
                Dim margin As Integer = 0
                Do While margin < Math.Min(size.Width, size.Height) \ 2
                    Dim l As Integer = margin, t As Integer = margin, r As Integer = size.Width - 1 - margin, b As Integer = size.Height - 1 - margin
                    If inside(l, t) AndAlso inside(r, t) AndAlso inside(l, b) AndAlso inside(r, b) AndAlso inside((l + r) \ 2, t) AndAlso inside((l + r) \ 2, b) AndAlso inside(l, (t + b) \ 2) AndAlso inside(r, (t + b) \ 2) Then
                        Return Rectangle.FromLTRB(l, t, r + 1, b + 1)
                    End If
                    margin += 1
                Loop
                Return Rectangle.Empty
            End Get
        End Property

        ''' <summary>The restricted-pixel map: 1 where a camera pixel lies outside the undistorted extents, else 0.</summary>
        Public Function UndistortMap() As Intensity16
            Dim size As Size = ImageSize
            Dim extents As Rectangle = UndistortExtents
            Dim pixels(size.Width * size.Height - 1) As UShort
            For y As Integer = 0 To size.Height - 1
                For x As Integer = 0 To size.Width - 1
                    If Not extents.Contains(x, y) Then pixels(y * size.Width + x) = 1US
                Next
            Next
            Return New Intensity16(pixels, size.Width, size.Height, False)
        End Function

        ''' <summary>
        ''' An overlay bitmap: restricted pixels in Color, the rest all but transparent in the opposite
        ''' colour (alpha 1: a copy of the bitmap keeps that colour, so a mask of Color keeps them).
        ''' </summary>
        Public Function UndistortMap(Color As Color) As Bitmap
            Dim size As Size = ImageSize
            Dim extents As Rectangle = UndistortExtents
            Dim overlay As New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height), Imaging.PixelFormat.Format32bppArgb)
            Dim restricted As Color = System.Drawing.Color.FromArgb(128, Color)
            Dim clear As Color = System.Drawing.Color.FromArgb(1, 255 - Color.R, 255 - Color.G, 255 - Color.B)
            For y As Integer = 0 To overlay.Height - 1
                For x As Integer = 0 To overlay.Width - 1
                    overlay.SetPixel(x, y, If(extents.Contains(x, y), clear, restricted))
                Next
            Next
            Return overlay
        End Function

    End Class

End Namespace
