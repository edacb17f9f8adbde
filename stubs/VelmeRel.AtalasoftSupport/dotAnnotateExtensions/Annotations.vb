' Stand-in for the maker's VelmeRel.dotAnnotateExtensions library: region annotations (rectangle, ellipse,
' rounded rectangle, diamond, triangle) with an outline, a fill and labels, drawn by the Atalasoft viewer
' stand-in, and helpers to nudge, measure and find annotations.
Imports System.Drawing.Drawing2D
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI

Namespace VelmeRel.dotAnnotateExtensions

    ''' <summary>Text drawn inside an annotation's top-left corner.</summary>
    Public Class AnnotationLabel
        Public Property Text As String = String.Empty
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 12)
        Public Property Color As Color

        Public Sub New(Color As Color)
            Me.Color = Color
        End Sub
    End Class

    Public Class TelrovexAnnotationData
        Public Property Outline As AnnotationPen = New AnnotationPen(Color.Aqua)
        Public Property Fill As AnnotationBrush
        Public ReadOnly Property Labels As New List(Of AnnotationLabel)
    End Class

    ''' <summary>A region annotation whose Data is a TelrovexAnnotationData; derived classes give the shape.</summary>
    Public MustInherit Class TelrovexAnnotation
        Inherits AnnotationUI

        Protected Sub New()
            Data = New TelrovexAnnotationData()
        End Sub

        ''' <summary>The shape's outline inside the rectangle r.</summary>
        Protected MustOverride Sub AddShape(Path As GraphicsPath, r As RectangleF)

        Protected Overrides Sub RenderAnnotation(g As Graphics)
            Dim d = TryCast(Data, TelrovexAnnotationData)
            If d Is Nothing Then Return
            Dim r = RectangleF.FromLTRB(Math.Min(Bounds.Left, Bounds.Right), Math.Min(Bounds.Top, Bounds.Bottom),
                                        Math.Max(Bounds.Left, Bounds.Right), Math.Max(Bounds.Top, Bounds.Bottom))
            Using path As New GraphicsPath()
                AddShape(path, r)
                If d.Fill IsNot Nothing AndAlso d.Fill.Color.A > 0 Then
                    Using b As New SolidBrush(d.Fill.Color)
                        g.FillPath(b, path)
                    End Using
                End If
                If d.Outline IsNot Nothing Then
                    Using p As New Pen(d.Outline.Color, d.Outline.Width)
                        g.DrawPath(p, path)
                    End Using
                End If
            End Using
            Dim y = r.Top
            For Each label In d.Labels
                If String.IsNullOrEmpty(label.Text) Then Continue For
                Using b As New SolidBrush(label.Color)
                    g.DrawString(label.Text, label.Font, b, r.Left + 2, y + 2)
                End Using
                y += label.Font.GetHeight(g)
            Next
        End Sub
    End Class

    Public Class TelrovexRectangleAnnotation
        Inherits TelrovexAnnotation
        Protected Overrides Sub AddShape(Path As GraphicsPath, r As RectangleF)
            Path.AddRectangle(r)
        End Sub
    End Class

    Public Class TelrovexEllipseAnnotation
        Inherits TelrovexAnnotation
        Protected Overrides Sub AddShape(Path As GraphicsPath, r As RectangleF)
            Path.AddEllipse(r)
        End Sub
    End Class

    Public Class TelrovexRoundRectangleAnnotation
        Inherits TelrovexAnnotation
        Protected Overrides Sub AddShape(Path As GraphicsPath, r As RectangleF)
            Dim d = Math.Max(1.0F, Math.Min(r.Width, r.Height) / 4)
            Path.AddArc(r.Left, r.Top, d, d, 180, 90)
            Path.AddArc(r.Right - d, r.Top, d, d, 270, 90)
            Path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
            Path.AddArc(r.Left, r.Bottom - d, d, d, 90, 90)
            Path.CloseFigure()
        End Sub
    End Class

    Public Class TelrovexDiamondAnnotation
        Inherits TelrovexAnnotation
        Protected Overrides Sub AddShape(Path As GraphicsPath, r As RectangleF)
            Dim cx = r.Left + r.Width / 2, cy = r.Top + r.Height / 2
            Path.AddPolygon({New PointF(cx, r.Top), New PointF(r.Right, cy), New PointF(cx, r.Bottom), New PointF(r.Left, cy)})
        End Sub
    End Class

    Public Class TelrovexTriangleAnnotation
        Inherits TelrovexAnnotation
        Protected Overrides Sub AddShape(Path As GraphicsPath, r As RectangleF)
            Path.AddPolygon({New PointF(r.Left + r.Width / 2, r.Top), New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)})
        End Sub
    End Class

    ''' <summary>The rectangle the program moves and sizes itself (region of interest, step-height planes).</summary>
    Public Class AkroRectangleAnnotation
        Inherits TelrovexRectangleAnnotation
    End Class

    ''' <summary>Pens and brushes shared by the region annotations; each call gives a new object.</summary>
    Public NotInheritable Class ImmutablePens
        Public Shared ReadOnly Property RegionOutline As AnnotationPen
            Get
                Return New AnnotationPen(Color.Aqua) With {.Width = 2}
            End Get
        End Property

        Public Shared ReadOnly Property GroupOutline As AnnotationPen
            Get
                Return New AnnotationPen(Color.Yellow) With {.Width = 2}
            End Get
        End Property
    End Class

    Public NotInheritable Class Utility

        Public Shared ReadOnly Property TransparentBrush As AnnotationBrush
            Get
                Return New AnnotationBrush(Color.Transparent)
            End Get
        End Property

        ''' <summary>Moves the annotations one pixel (ten with Shift) for an arrow key; True when they moved.</summary>
        Public Shared Function NudgeAnnotation(Annotations As List(Of AnnotationUI), KeyData As Keys) As Boolean
            Dim stepSize As Single = If((KeyData And Keys.Shift) = Keys.Shift, 10, 1)
            Dim dx As Single = 0, dy As Single = 0
            Select Case KeyData And Keys.KeyCode
                Case Keys.Left : dx = -stepSize
                Case Keys.Right : dx = stepSize
                Case Keys.Up : dy = -stepSize
                Case Keys.Down : dy = stepSize
                Case Else : Return False
            End Select
            Dim moved = False
            For Each a In Annotations
                If a.CanMove AndAlso (a.Security Is Nothing OrElse Not a.Security.Locked) Then
                    a.Location = New PointF(a.Location.X + dx, a.Location.Y + dy)
                    moved = True
                End If
            Next
            Return moved
        End Function

        ''' <summary>The Shape that an annotation draws.</summary>
        Public Shared Function AnnotationShape(Annotation As AnnotationUI) As VelmeRel.Utility.Shape
            If TypeOf Annotation Is TelrovexEllipseAnnotation OrElse TypeOf Annotation Is EllipseAnnotation Then Return VelmeRel.Utility.Shape.Ellipse
            If TypeOf Annotation Is TelrovexRoundRectangleAnnotation Then Return VelmeRel.Utility.Shape.RoundRectangle
            If TypeOf Annotation Is TelrovexDiamondAnnotation Then Return VelmeRel.Utility.Shape.Diamond
            If TypeOf Annotation Is TelrovexTriangleAnnotation Then Return VelmeRel.Utility.Shape.Triangle
            Return VelmeRel.Utility.Shape.Rectangle
        End Function

        ''' <summary>A new region annotation of the shape, outlined and labelled with its name.</summary>
        Public Shared Function CreateAnnotation(Shape As VelmeRel.Utility.Shape, Name As String, Outline As AnnotationPen) As TelrovexAnnotation
            Dim a As TelrovexAnnotation
            Select Case Shape
                Case VelmeRel.Utility.Shape.Ellipse : a = New TelrovexEllipseAnnotation()
                Case VelmeRel.Utility.Shape.RoundRectangle : a = New TelrovexRoundRectangleAnnotation()
                Case VelmeRel.Utility.Shape.Diamond : a = New TelrovexDiamondAnnotation()
                Case VelmeRel.Utility.Shape.Triangle : a = New TelrovexTriangleAnnotation()
                Case Else : a = New TelrovexRectangleAnnotation()
            End Select
            a.Name = Name
            Dim d = DirectCast(a.Data, TelrovexAnnotationData)
            d.Outline = Outline
            d.Labels.Add(New AnnotationLabel(Outline.Color) With {.Text = Name})
            Return a
        End Function

        ''' <summary>The smallest rectangle holding every annotation (empty when there are none).</summary>
        Public Shared Function Extents(Annotations As IEnumerable(Of AnnotationUI)) As Rectangle
            Dim r As RectangleF = RectangleF.Empty
            For Each a In Annotations
                Dim b = RectangleF.FromLTRB(Math.Min(a.Bounds.Left, a.Bounds.Right), Math.Min(a.Bounds.Top, a.Bounds.Bottom),
                                            Math.Max(a.Bounds.Left, a.Bounds.Right), Math.Max(a.Bounds.Top, a.Bounds.Bottom))
                r = If(r.IsEmpty, b, RectangleF.Union(r, b))
            Next
            Return Rectangle.Round(r)
        End Function

        ''' <summary>The annotation of the layer (or its sublayers) with the name, or Nothing.</summary>
        Public Shared Function GetAnnotation(Name As String, Layer As LayerAnnotation) As AnnotationUI
            For Each a In Layer.Items
                If a.Name = Name Then Return a
                Dim sublayer = TryCast(a, LayerAnnotation)
                If sublayer IsNot Nothing Then
                    Dim found = GetAnnotation(Name, sublayer)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
