' Stand-in for the maker's VelmeRel.Graphing.OpenGL library (an OpenGL 3D surface renderer): a plain renderer
' that draws a displacement map as a false-colour image, top down, with GDI+ into an offscreen bitmap.
Namespace VelmeRel.Graphing.OpenGL

    Public Class SceneSettings
        Public Property GraphSize As Size = New Size(640, 480)
        Public Property BackgroundColor As Color = Color.Black
        Public Property zDecimalPlaces As Integer = 2
    End Class

    ''' <summary>Colours each value of Data from blue (lowest) through green to red (highest); NaN is left out.</summary>
    Public Class SingleDisplacementRenderer
        ''' <summary>Heights by row and column.</summary>
        Public Property Data As Single(,)

        Public Sub Render(g As Graphics, Area As Rectangle)
            If Data Is Nothing Then Return
            Dim rows = Data.GetLength(0), cols = Data.GetLength(1)
            Dim values = Data.Cast(Of Single)().Where(Function(v) Not Single.IsNaN(v)).ToList()
            If values.Count = 0 Then Return
            Dim lo = values.Min(), hi = values.Max()
            Dim w = Area.Width / CSng(cols), h = Area.Height / CSng(rows)
            For r = 0 To rows - 1
                For c = 0 To cols - 1
                    Dim v = Data(r, c)
                    If Single.IsNaN(v) Then Continue For
                    Using b As New SolidBrush(ColorOf(If(hi > lo, (v - lo) / (hi - lo), 0.5F)))
                        g.FillRectangle(b, Area.X + c * w, Area.Y + r * h, w + 0.5F, h + 0.5F)
                    End Using
                Next
            Next
        End Sub

        Private Shared Function ColorOf(t As Single) As Color
            Dim red = CInt(255 * Math.Max(0, Math.Min(1, 2 * t - 1)))
            Dim blue = CInt(255 * Math.Max(0, Math.Min(1, 1 - 2 * t)))
            Return Color.FromArgb(red, 255 - red - blue, blue)
        End Function
    End Class

    ''' <summary>Renders the scene into a bitmap of the settings' GraphSize.</summary>
    Public Class OffscreenControl
        Public Property Settings As SceneSettings
        Public Property Renderer As SingleDisplacementRenderer

        Public Sub New(Settings As SceneSettings)
            Me.Settings = Settings
        End Sub

        Public Function Render() As Bitmap
            Dim bmp As New Bitmap(Settings.GraphSize.Width, Settings.GraphSize.Height)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Settings.BackgroundColor)
                If Renderer IsNot Nothing Then Renderer.Render(g, New Rectangle(Point.Empty, Settings.GraphSize))
            End Using
            Return bmp
        End Function
    End Class

End Namespace
