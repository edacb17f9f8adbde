' Stand-in for the maker's VelmeRel.AtalasoftSupport.AnnotateViewer2: the Atalasoft annotate viewer of the
' camera windows, which also tells when the size of the image it shows changes (so regions laid out on the
' image can follow).
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging

Namespace VelmeRel.AtalasoftSupport

    Public Class AnnotateViewer2
        Inherits AnnotateViewer

        Public Event ImageSizeChanged(sender As Object, e As EventArgs)

        Public Overrides Property Image As AtalaImage
            Get
                Return MyBase.Image
            End Get
            Set(value As AtalaImage)
                Dim oldSize = If(MyBase.Image Is Nothing, Drawing.Size.Empty, MyBase.Image.Size)
                MyBase.Image = value
                If value IsNot Nothing AndAlso value.Size <> oldSize Then RaiseEvent ImageSizeChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

End Namespace
