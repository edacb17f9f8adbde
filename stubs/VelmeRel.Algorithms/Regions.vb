' Stand-in for the maker's VelmeRel.Algorithms regions (not served by any registry): rectangles given
' as fractions of an image size, with a shape and a name, their lists (written as XML), the part
' orientation enums and the grating compensation surface.
Imports System.Globalization
Imports System.Xml.Linq
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms

    ''' <summary>A rectangle as fractions (0..1) of an image's width and height, rotated by Angle degrees about its centre.</summary>
    Public Class NormalizedRectangle

        ''' <summary>The kinds of coordinates a region can be given in.</summary>
        Public Enum Resolution
            Normalized
            Absolute
        End Enum

        Public Sub New()
            Me.New(0, 0, 1, 1)
        End Sub

        Public Sub New(X As Single, Y As Single, Width As Single, Height As Single)
            Me.X = X
            Me.Y = Y
            Me.Width = Width
            Me.Height = Height
        End Sub

        ''' <summary>Rectangle (pixels) of an image of size ImageSize.</summary>
        Public Sub New(Rectangle As RectangleF, ImageSize As Size)
            Me.New(Rectangle.X / ImageSize.Width, Rectangle.Y / ImageSize.Height, Rectangle.Width / ImageSize.Width, Rectangle.Height / ImageSize.Height)
        End Sub

        Public Sub New(Rectangle As Rectangle, ImageSize As Size)
            Me.New(CType(Rectangle, RectangleF), ImageSize)
        End Sub

        Public Sub New(Rectangle As Rectangle, ImageSize As Size, Angle As Single)
            Me.New(CType(Rectangle, RectangleF), ImageSize)
            Me.Angle = Angle
        End Sub

        ''' <summary>Rectangle relative to Reference (both in pixels): fractions of Reference, from its corner.</summary>
        Public Sub New(Rectangle As Rectangle, Reference As Rectangle)
            Me.New(New RectangleF(Rectangle.X - Reference.X, Rectangle.Y - Reference.Y, Rectangle.Width, Rectangle.Height), Reference.Size)
        End Sub

        Public Sub New(Other As NormalizedRectangle)
            Me.New(Other.X, Other.Y, Other.Width, Other.Height)
            Angle = Other.Angle
        End Sub

        Public Property X As Single
        Public Property Y As Single
        Public Property Width As Single
        Public Property Height As Single
        ''' <summary>The rotation in degrees, clockwise.</summary>
        Public Property Angle As Single

        ''' <summary>This rectangle (and its Angle) as the NormalizedRectangle part of a shape.</summary>
        Public Function Bounds() As NormalizedRectangle
            Return New NormalizedRectangle(Me)
        End Function

        Public Function AbsoluteRectangleF(ImageSize As SizeF) As RectangleF
            Return New RectangleF(X * ImageSize.Width, Y * ImageSize.Height, Width * ImageSize.Width, Height * ImageSize.Height)
        End Function

        ''' <summary>The rectangle in pixels of an image of size ImageSize (rounded).</summary>
        Public Function AbsoluteRectangle(ImageSize As Size) As Rectangle
            Return Rectangle.Round(AbsoluteRectangleF(ImageSize))
        End Function

        Public Function AbsoluteLocation(ImageSize As Size) As Point
            Return AbsoluteRectangle(ImageSize).Location
        End Function

        Public Function AbsoluteSize(ImageSize As Size) As Size
            Return AbsoluteRectangle(ImageSize).Size
        End Function

        Public Overrides Function ToString() As String
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Return String.Format(ci, "{0:0.####},{1:0.####},{2:0.####},{3:0.####}", X, Y, Width, Height)
        End Function
    End Class

    ''' <summary>Something with a name and a shape, as the items of a region list are.</summary>
    Public Interface IWithShape
        Property Name As String
        Property Shape As Shape
    End Interface

    ''' <summary>A named region: a normalized rectangle and the shape inside it.</summary>
    Public Class NormalizedRectangleWithShape
        Inherits NormalizedRectangle
        Implements IWithShape

        Public Sub New()
        End Sub

        Public Sub New(Rectangle As NormalizedRectangle)
            Me.New(Rectangle, Utility.Shape.Rectangle)
        End Sub

        Public Sub New(Rectangle As NormalizedRectangle, Shape As Shape)
            MyBase.New(Rectangle)
            Me.Shape = Shape
            Dim named As NormalizedRectangleWithShape = TryCast(Rectangle, NormalizedRectangleWithShape)
            If named IsNot Nothing Then Name = named.Name
        End Sub

        Public Sub New(Name As String, Shape As Shape, Rectangle As NormalizedRectangle)
            Me.New(Rectangle, Shape)
            Me.Name = Name
        End Sub

        Public Property Name As String = "" Implements IWithShape.Name
        Public Property Shape As Shape = Utility.Shape.Rectangle Implements IWithShape.Shape

        ''' <summary>True when pixel (Col, Row) of an image of size ImageSize lies inside the shape (rotation included).</summary>
        Public Function Contains(Col As Integer, Row As Integer, ImageSize As Size) As Boolean
            Return Contains(ImageSize)(Col, Row)
        End Function

        ''' <summary>A test of pixels (Col, Row) of an image of size ImageSize: inside the shape (rotation included).</summary>
        Public Function Contains(ImageSize As Size) As Func(Of Integer, Integer, Boolean)
            Dim r As RectangleF = AbsoluteRectangleF(ImageSize)
            If r.Width <= 0 OrElse r.Height <= 0 Then Return Function(c, w) False
            ' The pixel centre in the frame of the unrotated shape, as -1..1 across it.
            Dim a As Double = -Angle * Math.PI / 180
            Dim cos As Double = Math.Cos(a), sin As Double = Math.Sin(a)
            Dim cx As Double = r.X + r.Width / 2, cy As Double = r.Y + r.Height / 2, hw As Double = r.Width / 2, hh As Double = r.Height / 2
            Dim kind As Shape = Shape
            Return Function(Col As Integer, Row As Integer)
                       Dim dx As Double = Col + 0.5 - cx, dy As Double = Row + 0.5 - cy
                       Dim u As Double = (dx * cos - dy * sin) / hw
                       Dim v As Double = (dx * sin + dy * cos) / hh
                       Select Case kind
                           Case Utility.Shape.Ellipse, Utility.Shape.Circle
                               Return u * u + v * v <= 1
                           Case Utility.Shape.Diamond
                               Return Math.Abs(u) + Math.Abs(v) <= 1
                           Case Utility.Shape.Triangle
                               ' Apex at the top centre, base along the bottom edge.
                               Return v <= 1 AndAlso v >= -1 AndAlso Math.Abs(u) <= (v + 1) / 2
                           Case Utility.Shape.RoundRectangle
                               Const k As Double = 0.8
                               If Math.Abs(u) > 1 OrElse Math.Abs(v) > 1 Then Return False
                               If Math.Abs(u) <= k OrElse Math.Abs(v) <= k Then Return True
                               Return (Math.Abs(u) - k) ^ 2 + (Math.Abs(v) - k) ^ 2 <= (1 - k) ^ 2
                           Case Else
                               Return Math.Abs(u) <= 1 AndAlso Math.Abs(v) <= 1
                       End Select
                   End Function
        End Function

        Public Overrides Function ToString() As String
            Return Name & " " & Shape.ToString() & " " & MyBase.ToString()
        End Function
    End Class

    ''' <summary>A list of regions, written as XML: &lt;Regions Named="true" ContentType="ROI"&gt;&lt;Region Name=.. Shape=.. X=.. Y=.. Width=.. Height=.. Angle=../&gt;...</summary>
    Public Class NormalizedRectangleWithShapeList
        Inherits List(Of NormalizedRectangleWithShape)

        Public Enum ContentTypeEnum
            ROI
        End Enum

        Public Sub New(NamedList As Boolean)
            Me.New(NamedList, ContentTypeEnum.ROI)
        End Sub

        Public Sub New(NamedList As Boolean, ContentType As ContentTypeEnum)
            Me.NamedList = NamedList
            Me.ContentType = ContentType
        End Sub

        ''' <summary>True when the regions are told apart by their names.</summary>
        Public Property NamedList As Boolean
        Public Property ContentType As ContentTypeEnum

        Public Function ToXmlString() As String
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim root As New XElement("Regions", New XAttribute("Named", NamedList), New XAttribute("ContentType", ContentType.ToString()))
            For Each r As NormalizedRectangleWithShape In Me
                root.Add(New XElement("Region", New XAttribute("Name", If(r.Name, "")), New XAttribute("Shape", r.Shape.ToString()),
                                      New XAttribute("X", r.X.ToString("R", ci)), New XAttribute("Y", r.Y.ToString("R", ci)),
                                      New XAttribute("Width", r.Width.ToString("R", ci)), New XAttribute("Height", r.Height.ToString("R", ci)),
                                      New XAttribute("Angle", r.Angle.ToString("R", ci))))
            Next
            Return root.ToString()
        End Function

        Public Shared Function FromXmlString(Xml As String) As NormalizedRectangleWithShapeList
            Dim root As XElement = XElement.Parse(Xml)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim f As Func(Of XElement, String, Single) = Function(e, n) If(e.Attribute(n) Is Nothing, 0F, Single.Parse(e.Attribute(n).Value, NumberStyles.Float, ci))
            Dim result As New NormalizedRectangleWithShapeList(root.Attribute("Named") IsNot Nothing AndAlso Boolean.Parse(root.Attribute("Named").Value),
                If(root.Attribute("ContentType") Is Nothing, ContentTypeEnum.ROI, CType([Enum].Parse(GetType(ContentTypeEnum), root.Attribute("ContentType").Value, True), ContentTypeEnum)))
            For Each e As XElement In root.Elements("Region")
                Dim shape As Shape = If(e.Attribute("Shape") Is Nothing, Utility.Shape.Rectangle, CType([Enum].Parse(GetType(Shape), e.Attribute("Shape").Value, True), Shape))
                Dim r As New NormalizedRectangleWithShape(If(e.Attribute("Name") Is Nothing, "", e.Attribute("Name").Value), shape, New NormalizedRectangle(f(e, "X"), f(e, "Y"), f(e, "Width"), f(e, "Height")))
                r.Angle = f(e, "Angle")
                result.Add(r)
            Next
            Return result
        End Function
    End Class

    ''' <summary>How a part lies under the camera.</summary>
    Public Class XYOrientation
        Public Enum Pin1Location_t
            TopLeft
            TopRight
            BottomLeft
            BottomRight
        End Enum

        Public Enum MeasuredSide_t
            Top
            Bottom
        End Enum

        Public Enum InterfaceLocation_t
            Top
            Bottom
        End Enum
    End Class

    ''' <summary>
    ''' A polynomial surface z = sum of c(i,j) x^i y^j (i + j up to Order) over normalized coordinates,
    ''' coefficients in the order c(0,0), c(1,0), c(0,1), c(2,0) ...: the grating compensation surface.
    ''' </summary>
    Public Class polysurf3d
        Public Sub New()
        End Sub

        Public Sub New(Other As polysurf3d)
            Order = Other.Order
            Coefficients = New List(Of Double)(Other.Coefficients)
        End Sub

        Public Property Order As Integer = 2
        Public Property Coefficients As New List(Of Double)
    End Class

    ''' <summary>Linear least squares by the normal equations (small systems).</summary>
    Friend NotInheritable Class LeastSquares
        Private Sub New()
        End Sub

        ''' <summary>The coefficients c minimizing Σ (Rows(k)·c - Values(k))²; zeros when under-determined.</summary>
        Public Shared Function Fit(Rows As IList(Of Double()), Values As IList(Of Double)) As Double()
            Dim n As Integer = If(Rows.Count = 0, 0, Rows(0).Length)
            Dim a(n - 1, n) As Double
            For k As Integer = 0 To Rows.Count - 1
                For i As Integer = 0 To n - 1
                    For j As Integer = 0 To n - 1
                        a(i, j) += Rows(k)(i) * Rows(k)(j)
                    Next
                    a(i, n) += Rows(k)(i) * Values(k)
                Next
            Next
            Return Solve(a, n)
        End Function

        ''' <summary>Solves the augmented n × (n+1) system by Gaussian elimination with pivoting.</summary>
        Public Shared Function Solve(A As Double(,), N As Integer) As Double()
            Dim x(N - 1) As Double
            For col As Integer = 0 To N - 1
                Dim pivot As Integer = col
                For r As Integer = col + 1 To N - 1
                    If Math.Abs(A(r, col)) > Math.Abs(A(pivot, col)) Then pivot = r
                Next
                If Math.Abs(A(pivot, col)) < 1.0E-12 Then Return New Double(N - 1) {}
                For c As Integer = 0 To N
                    Dim t As Double = A(col, c) : A(col, c) = A(pivot, c) : A(pivot, c) = t
                Next
                For r As Integer = 0 To N - 1
                    If r = col Then Continue For
                    Dim f As Double = A(r, col) / A(col, col)
                    For c As Integer = col To N
                        A(r, c) -= f * A(col, c)
                    Next
                Next
            Next
            For i As Integer = 0 To N - 1
                x(i) = A(i, N) / A(i, i)
            Next
            Return x
        End Function
    End Class

End Namespace
