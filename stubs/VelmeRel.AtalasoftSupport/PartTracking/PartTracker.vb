' Stand-in for the maker's VelmeRel.PartTracking library (a Matrox MIL model finder and code reader behind the
' MIL runtime and dongle checks). The licence checks always refuse, as a licence stand-in must; behind them the
' classes do their work in process: the model finder searches a grey image for the model by normalised
' cross-correlation, the code reader decodes Data Matrix codes with ZXing.Net.
Imports System.Xml.Linq
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms

Namespace VelmeRel.PartTracking

    Public Enum ArrangeStartingPosition
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    Public Class MILNotInstalledException
        Inherits Exception
        Public Sub New()
            MyBase.New("The Matrox Imaging Library runtime is not installed.")
        End Sub
    End Class

    Public Class UnsupportedMILVersionException
        Inherits Exception
        Public ReadOnly Property InstalledVersion As String
        Public ReadOnly Property ExpectedVersion As String
        Public Sub New(Installed As String, Expected As String)
            MyBase.New("Unsupported Matrox Imaging Library version " & Installed & " (expected " & Expected & ").")
            InstalledVersion = Installed
            ExpectedVersion = Expected
        End Sub
    End Class

    Public Class MatroxModelFinderLicenseNotPresentException
        Inherits Exception
        Public Sub New()
            MyBase.New("The Matrox model finder licence (USB dongle) is not present.")
        End Sub
    End Class

    Public Class CodeReaderLicenseNotPresentException
        Inherits Exception
        Public Sub New()
            MyBase.New("The Matrox code reader licence (USB dongle) is not present.")
        End Sub
    End Class

    ''' <summary>One found instance of a model: its four corners (top-left, top-right, bottom-right,
    ''' bottom-left) in target image pixels, its match score (0..1) and a name.</summary>
    Public Class Occurrence
        Public Property Name As String = String.Empty
        Public Property Corners As New List(Of PointF)
        Public Property Score As Single
        Public Property ModelIndex As Integer

        Public Sub New()
        End Sub

        Public Sub New(Other As Occurrence)
            Name = Other.Name
            Corners = New List(Of PointF)(Other.Corners)
            Score = Other.Score
            ModelIndex = Other.ModelIndex
        End Sub

        Public ReadOnly Property Bounds As RectangleF
            Get
                Dim l = Corners.Min(Function(p) p.X), t = Corners.Min(Function(p) p.Y)
                Return RectangleF.FromLTRB(l, t, Corners.Max(Function(p) p.X), Corners.Max(Function(p) p.Y))
            End Get
        End Property

        Public Function ToXmlString() As String
            Dim x As New XElement("Occurrence", New XAttribute("Name", Name), New XAttribute("Score", Score),
                                  New XAttribute("Model", ModelIndex))
            For Each p In Corners
                x.Add(New XElement("Corner", New XAttribute("X", p.X), New XAttribute("Y", p.Y)))
            Next
            Return x.ToString()
        End Function

        Public Shared Function FromXmlString(Xml As String) As Occurrence
            Dim x As XElement = XElement.Parse(Xml)
            Dim o As New Occurrence With {.Name = CStr(x.Attribute("Name")),
                                          .Score = If(x.Attribute("Score") Is Nothing, 0, CSng(x.Attribute("Score"))),
                                          .ModelIndex = If(x.Attribute("Model") Is Nothing, 0, CInt(x.Attribute("Model")))}
            For Each c In x.Elements("Corner")
                o.Corners.Add(New PointF(CSng(c.Attribute("X")), CSng(c.Attribute("Y"))))
            Next
            Return o
        End Function
    End Class

    Public Class ModelFinderSearchResult
        Public Property Occurrence As New List(Of Occurrence)
        ''' <summary>The image that was searched.</summary>
        Public Property Target As Bitmap
        Public Property Name As String = String.Empty
    End Class

    ''' <summary>A focus measure: the mean squared gradient of the image (higher is sharper).</summary>
    Public Class FocusIndicator
        Public Function FocusIndicatorValue(Image As Intensity16) As Integer
            Return CInt(Math.Min(Integer.MaxValue, GrayImage.FromIntensity(Image).MeanSquaredGradient()))
        End Function

        Public Sub ShutDown()
        End Sub
    End Class

    ''' <summary>The model finder and code reader. Models are an image (SetImageModel) or a synthetic shape of a
    ''' given size; Search finds them in the target image.</summary>
    Partial Public Class PartTracker

        ''' <summary>The MIL model finder licence (dongle). The stand-in has none and always refuses.</summary>
        Public Shared ReadOnly Property ModelFinderLicensePresent As Boolean
            Get
                Return mDongleFound
            End Get
        End Property
        ''' <summary>Nothing sets it: no dongle is ever found (a test reaches the tracker from behind the check through it).</summary>
        Private Shared mDongleFound As Boolean

        Public Enum ShapeValue
            Ellipse
            Rectangle
        End Enum

        ''' <summary>Model types. The files name them in two generations; equal values are the same type
        ''' (8 and 16 ellipses, 32 and 64 rectangles, 4 an image).</summary>
        Public Enum ModelTypeValue
            None = 0
            Defined = 1
            Image = 4
            Circle = 8
            PerimeterPattern = 8
            Ellipse = 16
            FilledPattern = 16
            Square = 32
            Polygon = 32
            InkedCorners = 32
            RotatedSquare = 64
            Keystone = 64
            FilledPolygon = 64
            AreaOtsu = 128
        End Enum

        Public Class SearchAreaSettings
            Public Property Bounds As NormalizedRectangleWithShape
            Public Property Enabled As Boolean = True
            Public Sub New(Bounds As NormalizedRectangleWithShape)
                Me.Bounds = Bounds
            End Sub
        End Class

        Friend Class Model
            Public Type As ModelTypeValue
            Public Size As Size
            Public Image As GrayImage
            Public Instances As Integer = 1
        End Class

        Friend ReadOnly Models As New List(Of Model)
        Private ReadOnly mSearchAreas As New List(Of SearchAreaSettings)
        Private mTarget As GrayImage

        ''' <summary>The lowest correlation (0..1) that counts as a match.</summary>
        Public Property MinimumScore As Single = 0.6F

        ''' <summary>The code-reader licence. The stand-in has none: always False.</summary>
        Public ReadOnly Property CodeLicensePresent As Boolean
            Get
                Return mCodeLicenseFound
            End Get
        End Property
        ''' <summary>Nothing sets it: no code-reader licence is ever found (a test reaches the reader from behind the check through it).</summary>
        Private Shared mCodeLicenseFound As Boolean

        Public ReadOnly Property ModelCount As Integer
            Get
                Return Models.Count
            End Get
        End Property

        Public ReadOnly Property ModelType(Index As Integer) As ModelTypeValue
            Get
                Return Models(Index).Type
            End Get
        End Property

        Public ReadOnly Property ModelSize(Index As Integer) As Size
            Get
                Return Models(Index).Size
            End Get
        End Property

        Public Property NumberOfInstances(Index As Integer) As Integer
            Get
                Return Models(Index).Instances
            End Get
            Set(value As Integer)
                Models(Index).Instances = value
            End Set
        End Property

        Public Property SearchArea(Index As Integer) As SearchAreaSettings
            Get
                Return If(Index < mSearchAreas.Count, mSearchAreas(Index), Nothing)
            End Get
            Set(value As SearchAreaSettings)
                While mSearchAreas.Count <= Index
                    mSearchAreas.Add(Nothing)
                End While
                mSearchAreas(Index) = value
            End Set
        End Property

        Public ReadOnly Property SearchAreaEnabled(Index As Integer) As Boolean
            Get
                Dim a = SearchArea(Index)
                Return a IsNot Nothing AndAlso a.Enabled AndAlso a.Bounds IsNot Nothing
            End Get
        End Property

        ''' <summary>The search area's rectangle; the whole image when there is none.</summary>
        Public ReadOnly Property SearchAreaBounds(Index As Integer) As NormalizedRectangle
            Get
                If SearchAreaEnabled(Index) Then Return SearchArea(Index).Bounds
                Return New NormalizedRectangle(New RectangleF(0, 0, 1, 1), New Size(1, 1))
            End Get
        End Property

        ''' <summary>Replaces model 0 with an image model (rows by columns of grey values).</summary>
        Public Sub SetImageModel(Model As Byte(,))
            SetModel(New Model With {.Type = ModelTypeValue.Image, .Image = GrayImage.FromByteMatrix(Model),
                                     .Size = New Size(Model.GetLength(1), Model.GetLength(0))})
        End Sub

        ''' <summary>Replaces model 0 with a synthetic shape model of the given size.</summary>
        Public Sub SetShapeModel(Shape As ShapeValue, Size As Size)
            If Size.Width < 2 OrElse Size.Height < 2 Then Throw New ArgumentException("The model must be at least 2 x 2 pixels.")
            SetModel(New Model With {.Type = If(Shape = ShapeValue.Ellipse, ModelTypeValue.Ellipse, ModelTypeValue.Square), .Size = Size})
        End Sub

        Private Sub SetModel(m As Model)
            If Models.Count > 0 Then
                m.Instances = Models(0).Instances
                Models(0) = m
            Else
                Models.Add(m)
            End If
        End Sub

        Public Sub AssignTargetImage(Image As Object)
            mTarget = GrayImage.FromAny(Image)
        End Sub

        ''' <summary>Finds every model in the target image: up to NumberOfInstances matches each (0 for all),
        ''' best first, none overlapping another by more than half.</summary>
        Public Function Search() As ModelFinderSearchResult
            If mTarget Is Nothing Then Throw New InvalidOperationException("No target image has been assigned.")
            Dim result As New ModelFinderSearchResult With {.Target = mTarget.ToBitmap()}
            For i = 0 To Models.Count - 1
                Dim m = Models(i)
                Dim template As GrayImage = If(m.Type = ModelTypeValue.Image, m.Image, GrayImage.Shape(m.Type, m.Size))
                If template Is Nothing Then Continue For
                For Each hit In mTarget.Match(template, MinimumScore, m.Instances)
                    Dim o As New Occurrence With {.Score = hit.Value, .ModelIndex = i, .Name = (result.Occurrence.Count + 1).ToString("D4")}
                    Dim r As RectangleF = hit.Key
                    o.Corners.AddRange({r.Location, New PointF(r.Right, r.Top), New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)})
                    result.Occurrence.Add(o)
                Next
            Next
            Return result
        End Function

        ''' <summary>Orders occurrences in rows (Horizontal) or columns (Vertical) from the starting corner; centres
        ''' closer than Tolerance across the reading direction share a row or column.</summary>
        Public Sub SortResult(Occurrences As List(Of Occurrence), Start As ArrangeStartingPosition, Direction As Orientation, Tolerance As Integer)
            Dim fromRight = Start = ArrangeStartingPosition.TopRight OrElse Start = ArrangeStartingPosition.BottomRight
            Dim fromBottom = Start = ArrangeStartingPosition.BottomLeft OrElse Start = ArrangeStartingPosition.BottomRight
            Dim centre = Function(o As Occurrence)
                             Dim b = o.Bounds
                             Dim x = b.X + b.Width / 2, y = b.Y + b.Height / 2
                             Return New PointF(If(fromRight, -x, x), If(fromBottom, -y, y))
                         End Function
            Dim across = Function(p As PointF) If(Direction = Orientation.Horizontal, p.Y, p.X)
            Dim along = Function(p As PointF) If(Direction = Orientation.Horizontal, p.X, p.Y)
            Dim remaining = Occurrences.OrderBy(Function(o) across(centre(o))).ToList()
            Occurrences.Clear()
            While remaining.Count > 0
                Dim lineStart = across(centre(remaining(0)))
                Dim line = remaining.Where(Function(o) across(centre(o)) - lineStart <= Tolerance).ToList()
                remaining.RemoveAll(Function(o) line.Contains(o))
                Occurrences.AddRange(line.OrderBy(Function(o) along(centre(o))))
            End While
        End Sub

        Public Function FocusIndicatorValue(Image As Intensity16) As Integer
            Return New FocusIndicator().FocusIndicatorValue(Image)
        End Function

        ''' <summary>Draws an occurrence's outline, moved by Offset, as four lines on the layer.</summary>
        Public Shared Sub DrawOccurrence(Occurrence As Object, Offset As Point, Pen As AnnotationPen, Layer As LayerAnnotation)
            Dim o = TryCast(Occurrence, Occurrence)
            If o Is Nothing OrElse o.Corners.Count = 0 Then Return
            For i = 0 To o.Corners.Count - 1
                Dim a = o.Corners(i), b = o.Corners((i + 1) Mod o.Corners.Count)
                Layer.Items.Add(New LineAnnotation() With {.StartPoint = New PointF(a.X + Offset.X, a.Y + Offset.Y),
                                .EndPoint = New PointF(b.X + Offset.X, b.Y + Offset.Y), .Outline = Pen, .Name = o.Name})
            Next
        End Sub

        ''' <summary>Reads Data Matrix codes in each named region of the image. Refused without the code-reader
        ''' licence, which the stand-in never has.</summary>
        Public Function Scan(Image As Intensity16, Regions As NormalizedRectangleWithShapeList, Settings As DatamatrixCodeReaderSettings) As Dictionary(Of String, List(Of DatamatrixReadResult))
            If Not CodeLicensePresent Then Throw New CodeReaderLicenseNotPresentException()
            Dim gray = GrayImage.FromIntensity(Image)
            Dim results As New Dictionary(Of String, List(Of DatamatrixReadResult))
            For Each region As NormalizedRectangleWithShape In Regions
                Dim r As Rectangle = Rectangle.Intersect(region.AbsoluteRectangle(New Size(gray.Width, gray.Height)), New Rectangle(0, 0, gray.Width, gray.Height))
                Dim crop As Bitmap = gray.Crop(r).ToBitmap()
                results(region.Name) = New List(Of DatamatrixReadResult) From {DatamatrixReadResult.Read(crop, Settings)}
            Next
            Return results
        End Function

#Region "Settings"
        ''' <summary>The models, search areas and score as the "PartTracker.xml" entry of an AKM container.</summary>
        Public Sub Load(Settings As AKMFile)
            FromXml(XElement.Parse(Settings.extract_data_as_string(SettingsEntry)))
        End Sub

        Friend Const SettingsEntry As String = "PartTracker.xml"

        ''' <summary>The settings as an AKM container holding PartTracker.xml.</summary>
        Friend Function SaveAsByte() As Byte()
            Dim akm As New AKMFile()
            akm.add(ToXml().ToString(), SettingsEntry)
            Return akm.save_to_byte_array()
        End Function

        Friend Function ToXml() As XElement
            Dim x As New XElement("PartTracker", New XAttribute("MinimumScore", MinimumScore))
            For Each m In Models
                Dim e As New XElement("Model", New XAttribute("Type", m.Type.ToString()), New XAttribute("Width", m.Size.Width),
                                      New XAttribute("Height", m.Size.Height), New XAttribute("Instances", m.Instances))
                If m.Image IsNot Nothing Then e.Value = Convert.ToBase64String(m.Image.ToBytes())
                x.Add(e)
            Next
            For Each a In mSearchAreas
                If a IsNot Nothing AndAlso a.Bounds IsNot Nothing Then
                    Dim r As RectangleF = a.Bounds.AbsoluteRectangleF(New SizeF(1, 1))
                    x.Add(New XElement("SearchArea", New XAttribute("Enabled", a.Enabled), New XAttribute("X", r.X),
                                       New XAttribute("Y", r.Y), New XAttribute("Width", r.Width), New XAttribute("Height", r.Height)))
                End If
            Next
            Return x
        End Function

        Friend Sub FromXml(x As XElement)
            Models.Clear()
            mSearchAreas.Clear()
            If x.Attribute("MinimumScore") IsNot Nothing Then MinimumScore = CSng(x.Attribute("MinimumScore"))
            For Each e In x.Elements("Model")
                Dim m As New Model With {.Type = CType([Enum].Parse(GetType(ModelTypeValue), CStr(e.Attribute("Type"))), ModelTypeValue),
                                         .Size = New Size(CInt(e.Attribute("Width")), CInt(e.Attribute("Height"))),
                                         .Instances = CInt(e.Attribute("Instances"))}
                If Not String.IsNullOrEmpty(e.Value) Then m.Image = GrayImage.FromBytes(m.Size, Convert.FromBase64String(e.Value))
                Models.Add(m)
            Next
            For Each e In x.Elements("SearchArea")
                Dim r As New RectangleF(CSng(e.Attribute("X")), CSng(e.Attribute("Y")), CSng(e.Attribute("Width")), CSng(e.Attribute("Height")))
                mSearchAreas.Add(New SearchAreaSettings(New NormalizedRectangleWithShape(New NormalizedRectangle(r, New Size(1, 1)), Utility.Shape.Rectangle)) With {.Enabled = CBool(e.Attribute("Enabled"))})
            Next
        End Sub
#End Region

    End Class

End Namespace
