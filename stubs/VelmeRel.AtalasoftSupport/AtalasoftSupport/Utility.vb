' Stand-in for the maker's VelmeRel.AtalasoftSupport.Utility helpers: converts an annotation on an image to
' the normalised region (rectangle, angle, shape and name) that recipes and cameras use.
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms

Namespace VelmeRel.AtalasoftSupport.Utility

    Public Module UtilityFunctions

        ''' <summary>The annotation's bounds, rotation, shape and name, normalised to an image of ImageSize.</summary>
        Public Function NormalizedAnnotation(Annotation As AnnotationUI, ImageSize As Size) As NormalizedRectangleWithShape
            Dim b = Annotation.Bounds
            Dim r = RectangleF.FromLTRB(Math.Min(b.Left, b.Right), Math.Min(b.Top, b.Bottom), Math.Max(b.Left, b.Right), Math.Max(b.Top, b.Bottom))
            Dim n As New NormalizedRectangle(r, ImageSize)
            n.Angle = Annotation.Rotation
            Return New NormalizedRectangleWithShape(Annotation.Name, dotAnnotateExtensions.Utility.AnnotationShape(Annotation), n)
        End Function

    End Module

End Namespace
