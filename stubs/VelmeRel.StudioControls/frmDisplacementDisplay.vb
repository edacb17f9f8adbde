' Stands in for the maker's Velmerel.StudioControls library: the height (displacement) display of
' the result window, as a false-colour map or as the two centre-line profiles.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports VelmeRel.Algorithms

Namespace Velmerel.StudioControls

    ''' <summary>
    ''' Draws a height map (NaN = no data). SinglePlot shows a false-colour map with a colour bar;
    ''' AlignedProfiles shows the horizontal and vertical centre lines as curves. The lateral axis
    ''' is in pixels when ShowLateralAxesInPixels (or the map has no lateral resolution), else in
    ''' the map's length unit.
    ''' </summary>
    Public Class frmDisplacementDisplay
        Inherits Control

        Public Enum DisplacementDisplayValue
            SinglePlot
            AlignedProfiles
        End Enum

        Private mMap As Displacement
        Private mMapImage As Bitmap
        Private mTitle As String = String.Empty
        Private mDisplay As DisplacementDisplayValue = DisplacementDisplayValue.SinglePlot
        Private mShowLateralAxesInPixels As Boolean
        Private mCommonZScale As Tuple(Of Single, Single)

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.White
        End Sub

        Public Property DisplacementDisplay As DisplacementDisplayValue
            Get
                Return mDisplay
            End Get
            Set(value As DisplacementDisplayValue)
                mDisplay = value
                Invalidate()
            End Set
        End Property

        Public Property ShowLateralAxesInPixels As Boolean
            Get
                Return mShowLateralAxesInPixels
            End Get
            Set(value As Boolean)
                mShowLateralAxesInPixels = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Shows Map (Nothing clears) on the colour scale (low, high), or on its own range when Scale is Nothing.</summary>
        Friend Sub SetHeights(ByVal Map As Displacement, ByVal Title As String, ByVal Scale As Tuple(Of Single, Single))
            mMap = Map
            mTitle = Title
            mCommonZScale = If(Scale, Range({Map}))
            If mMapImage IsNot Nothing Then mMapImage.Dispose()
            mMapImage = If(Map Is Nothing, Nothing, ColourMap(Map, mCommonZScale))
            Invalidate()
        End Sub

        ''' <summary>The lowest and highest height of the maps, ignoring NaN; Nothing when there is none.</summary>
        Friend Shared Function Range(ByVal Maps As IEnumerable(Of Displacement)) As Tuple(Of Single, Single)
            Dim lo = Single.MaxValue, hi = Single.MinValue
            For Each map In Maps.Where(Function(m) m IsNot Nothing)
                For Each v In map.valid_values()
                    lo = Math.Min(lo, v)
                    hi = Math.Max(hi, v)
                Next
            Next
            Return If(lo > hi, Nothing, Tuple.Create(lo, hi))
        End Function

        ''' <summary>Blue (0) through green to red (1).</summary>
        Private Shared Function Colour(ByVal t As Double) As Color
            t = Math.Min(1, Math.Max(0, t))
            Return Color.FromArgb(CInt(255 * Math.Min(1, Math.Max(0, 2 * t - 0.5))), CInt(255 * (1 - Math.Abs(2 * t - 1))), CInt(255 * Math.Min(1, Math.Max(0, 1.5 - 2 * t))))
        End Function

        ''' <summary>One pixel per height, coloured by its place in Scale; NaN is black.</summary>
        Private Shared Function ColourMap(ByVal Map As Displacement, ByVal Scale As Tuple(Of Single, Single)) As Bitmap
            Dim w = Map.cols, h = Map.rows
            If w = 0 OrElse h = 0 Then Return Nothing
            Dim lo = If(Scale Is Nothing, 0.0F, Scale.Item1)
            Dim span = If(Scale Is Nothing OrElse Scale.Item2 <= lo, 1.0F, Scale.Item2 - lo)
            Dim argb(w * h - 1) As Integer
            For y = 0 To h - 1
                For x = 0 To w - 1
                    Dim v = Map(y, x)
                    argb(y * w + x) = If(Single.IsNaN(v), Color.Black, Colour((v - lo) / span)).ToArgb()
                Next
            Next
            Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Dim data = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            For y = 0 To h - 1
                Marshal.Copy(argb, y * w, data.Scan0 + y * data.Stride, w)
            Next
            bmp.UnlockBits(data)
            Return bmp
        End Function

        ''' <summary>The false-colour map of Map drawn at Size with its colour bar (Nothing without a map).</summary>
        Friend Shared Function Render(ByVal Map As Displacement, ByVal Size As Size) As Bitmap
            If Map Is Nothing Then Return Nothing
            Dim scale = Range({Map})
            Dim bmp As New Bitmap(Size.Width, Size.Height)
            Using g = Graphics.FromImage(bmp), image = ColourMap(Map, scale)
                g.Clear(Color.White)
                Draw(g, New Rectangle(Point.Empty, Size), Map, image, scale, DisplacementDisplayValue.SinglePlot, False, String.Empty)
            End Using
            Return bmp
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            If mMap Is Nothing Then
                TextRenderer.DrawText(e.Graphics, "No height data", Font, ClientRectangle, Color.Gray, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Return
            End If
            Draw(e.Graphics, ClientRectangle, mMap, mMapImage, mCommonZScale, mDisplay, mShowLateralAxesInPixels, mTitle)
        End Sub

        Private Shared Sub Draw(ByVal g As Graphics, ByVal Bounds As Rectangle, ByVal Map As Displacement, ByVal MapImage As Bitmap, ByVal Scale As Tuple(Of Single, Single),
                                ByVal Display As DisplacementDisplayValue, ByVal AxesInPixels As Boolean, ByVal Title As String)
            Dim w = Map.cols, h = Map.rows
            Dim plot = New Rectangle(Bounds.Left + 50, Bounds.Top + 20, Bounds.Width - 130, Bounds.Height - 45)
            If plot.Width < 10 OrElse plot.Height < 10 OrElse MapImage Is Nothing Then Return
            Dim lo = If(Scale Is Nothing, 0.0F, Scale.Item1), hi = If(Scale Is Nothing, 1.0F, Scale.Item2)
            Dim span = If(hi > lo, hi - lo, 1.0F)
            Dim f = SystemFonts.DefaultFont
            TextRenderer.DrawText(g, Title & " (" & Map.unit.ToString() & ")", f, New Point(plot.Left, Bounds.Top + 2), Color.Black)
            If Display = DisplacementDisplayValue.SinglePlot Then
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.DrawImage(MapImage, plot)
                For i = 0 To plot.Height - 1
                    Using p As New Pen(Colour(1 - i / Math.Max(1, plot.Height - 1)))
                        g.DrawLine(p, plot.Right + 10, plot.Top + i, plot.Right + 25, plot.Top + i)
                    End Using
                Next
                TextRenderer.DrawText(g, hi.ToString("G4"), f, New Point(plot.Right + 28, plot.Top), Color.Black)
                TextRenderer.DrawText(g, lo.ToString("G4"), f, New Point(plot.Right + 28, plot.Bottom - 12), Color.Black)
            Else
                ' Centre lines: horizontal in blue, vertical in red, both across the plot width.
                g.DrawRectangle(Pens.Gray, plot)
                For Each horizontal In {True, False}
                    Dim n = If(horizontal, w, h)
                    Dim pts As New List(Of PointF)
                    For i = 0 To n - 1
                        Dim v = If(horizontal, Map(h \ 2, i), Map(i, w \ 2))
                        If Single.IsNaN(v) Then Continue For
                        pts.Add(New PointF(plot.Left + CSng(plot.Width * i / Math.Max(1, n - 1)), plot.Bottom - CSng(plot.Height * (v - lo) / span)))
                    Next
                    If pts.Count > 1 Then g.DrawLines(If(horizontal, Pens.Blue, Pens.Red), pts.ToArray())
                Next
                TextRenderer.DrawText(g, hi.ToString("G4"), f, New Point(Bounds.Left + 2, plot.Top), Color.Black)
                TextRenderer.DrawText(g, lo.ToString("G4"), f, New Point(Bounds.Left + 2, plot.Bottom - 12), Color.Black)
            End If
            Dim right = (w - 1).ToString() & " px"
            If Not AxesInPixels AndAlso Map.lres IsNot Nothing AndAlso Map.lres.val.Width > 0 Then
                right = (w * Map.lres.val.Width).ToString("G4") & " " & Map.lres.unit.ToString()
            End If
            TextRenderer.DrawText(g, "0", f, New Point(plot.Left, plot.Bottom + 3), Color.Black)
            TextRenderer.DrawText(g, right, f, New Point(plot.Right - TextRenderer.MeasureText(right, f).Width, plot.Bottom + 3), Color.Black)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso mMapImage IsNot Nothing Then mMapImage.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
