' Part of the VelmeRel.Recipe stand-in: the images the OutputWriter saves, drawn from a region's
' measured data: grey phase / displacement images, a colour contour of the surface, a surface
' graph with its title and footer, and layouts of all regions of an acquisition.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization

Namespace VelmeRel.Recipe

    Friend Module ResultImages

        Public Function Render(Node As AnalysisRecipeBase, Config As OutputConfigImage, Values As Dictionary(Of String, String)) As Bitmap
            Select Case True
                Case TypeOf Config Is OutputConfigPhaseLayout
                    Return Layout(Node, AddressOf ResultData.PhaseMap)
                Case TypeOf Config Is OutputConfigDisplacementLayout
                    Return Layout(Node, AddressOf ResultData.HeightMap)
                Case TypeOf Config Is OutputConfigPhaseImage
                    Return Grey(Required(ResultData.PhaseMap(Node.Data), Node))
                Case TypeOf Config Is OutputConfigDisplacementImage
                    Return Grey(Required(ResultData.HeightMap(Node.Data), Node))
                Case TypeOf Config Is OutputConfigSourceDataBrightness
                    Return ResultData.BrightnessBitmap(Node.Data)
                Case TypeOf Config Is OutputConfigSurfaceGraph
                    Dim graphConfig As OutputConfigSurfaceGraph = DirectCast(Config, OutputConfigSurfaceGraph)
                    Return Graph(Required(ResultData.HeightMap(Node.Data, graphConfig.SceneSettings3D.zUnit), Node), graphConfig, Values)
                Case Else
                    Return Contour(Required(ResultData.HeightMap(Node.Data), Node))
            End Select
        End Function

        Private Function Required(Map As Single(,), Node As AnalysisRecipeBase) As Single(,)
            If Map Is Nothing Then Throw New InvalidOperationException("Region '" & Node.Name & "' has no measured data to draw.")
            Return Map
        End Function

        Private Sub Range(Map As Single(,), ByRef Low As Single, ByRef High As Single)
            Low = Single.MaxValue
            High = Single.MinValue
            For Each v As Single In Map
                If Single.IsNaN(v) Then Continue For
                Low = Math.Min(Low, v)
                High = Math.Max(High, v)
            Next
            If Low > High Then Low = 0 : High = 0
        End Sub

        ''' <summary>Draws each value of Map with Colour(fraction of the range); NaN (masked) points black.</summary>
        Private Function Draw(Map As Single(,), Colour As Func(Of Single, Color)) As Bitmap
            Dim h As Integer = Map.GetLength(0), w As Integer = Map.GetLength(1)
            Dim low, high As Single
            Range(Map, low, high)
            Dim bmp As New Bitmap(Math.Max(1, w), Math.Max(1, h), PixelFormat.Format32bppArgb)
            Dim pixels(Math.Max(1, w) * Math.Max(1, h) - 1) As Integer
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim v As Single = Map(y, x)
                    pixels(y * w + x) = If(Single.IsNaN(v), Color.Black, Colour(If(high > low, (v - low) / (high - low), 0.5F))).ToArgb()
                Next
            Next
            Dim bits As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To bmp.Height - 1
                    Runtime.InteropServices.Marshal.Copy(pixels, y * bmp.Width, bits.Scan0 + y * bits.Stride, bmp.Width)
                Next
            Finally
                bmp.UnlockBits(bits)
            End Try
            Return bmp
        End Function

        Private Function Grey(Map As Single(,)) As Bitmap
            Return Draw(Map, Function(f)
                                 Dim g As Integer = CInt(f * 255)
                                 Return Color.FromArgb(g, g, g)
                             End Function)
        End Function

        ''' <summary>Blue (low) through green to red (high).</summary>
        Private Function Jet(F As Single) As Color
            Dim r As Double = Math.Min(1, Math.Max(0, 1.5 - Math.Abs(4 * F - 3)))
            Dim g As Double = Math.Min(1, Math.Max(0, 1.5 - Math.Abs(4 * F - 2)))
            Dim b As Double = Math.Min(1, Math.Max(0, 1.5 - Math.Abs(4 * F - 1)))
            Return Color.FromArgb(CInt(r * 255), CInt(g * 255), CInt(b * 255))
        End Function

        Private Function Contour(Map As Single(,)) As Bitmap
            Return Draw(Map, AddressOf Jet)
        End Function

        ''' <summary>The colour contour scaled into the graph size, the filled title above it and the footer lines below it.</summary>
        Private Function Graph(Map As Single(,), Config As OutputConfigSurfaceGraph, Values As Dictionary(Of String, String)) As Bitmap
            Dim size As Size = If(Config.SceneSettings3D.GraphSize.IsEmpty, New Size(800, 600), Config.SceneSettings3D.GraphSize)
            Dim title As String = SafeFill(Config.TitleTemplate, Values)
            Dim footer As String = SafeFill(Config.FooterTemplate, Values).Replace("\n", vbLf)
            Dim low, high As Single
            Range(Map, low, high)
            Dim bmp As New Bitmap(size.Width, size.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp), font As New Font(FontFamily.GenericSansSerif, 10)
                g.Clear(Color.White)
                Dim titleHeight As Integer = CInt(g.MeasureString(title & " ", font, size.Width).Height) + 4
                Dim footerHeight As Integer = CInt(g.MeasureString(footer & " ", font, size.Width).Height) + 4
                Dim scaleText As String = "z: " & low.ToString("F" & Config.SceneSettings3D.zDecimalPlaces, CultureInfo.InvariantCulture) & " .. " &
                    high.ToString("F" & Config.SceneSettings3D.zDecimalPlaces, CultureInfo.InvariantCulture) & " " & If(Config.SceneSettings3D.zUnit Is Nothing, "", Config.SceneSettings3D.zUnit.abbr)
                g.DrawString(title, font, Brushes.Black, New RectangleF(0, 0, size.Width, titleHeight))
                Dim area As New Rectangle(0, titleHeight, size.Width, Math.Max(1, size.Height - titleHeight - 2 * footerHeight))
                Using contourImage As Bitmap = Contour(Map)
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.DrawImage(contourImage, Fit(contourImage.Size, area))
                End Using
                g.DrawString(scaleText, font, Brushes.Black, New RectangleF(0, area.Bottom, size.Width, footerHeight))
                g.DrawString(footer, font, Brushes.Black, New RectangleF(0, area.Bottom + footerHeight, size.Width, footerHeight))
            End Using
            Return bmp
        End Function

        Private Function SafeFill(Template As String, Values As Dictionary(Of String, String)) As String
            Try
                Return OutputTemplates.Fill(Template, Values)
            Catch ex As TemplateUnknownVariablesException
                Return Template
            End Try
        End Function

        Private Function Fit(Source As Size, Area As Rectangle) As Rectangle
            Dim scale As Double = Math.Min(Area.Width / CDbl(Math.Max(1, Source.Width)), Area.Height / CDbl(Math.Max(1, Source.Height)))
            Dim w As Integer = CInt(Source.Width * scale), h As Integer = CInt(Source.Height * scale)
            Return New Rectangle(Area.X + (Area.Width - w) \ 2, Area.Y + (Area.Height - h) \ 2, w, h)
        End Function

        ''' <summary>Every region of the analysis drawn (grey map of its data) at its place in the source image, outlined in its result's colour and named.</summary>
        Private Function Layout(Node As AnalysisRecipeBase, Map As Func(Of Object, Single(,))) As Bitmap
            Dim analysis As AnalysisRecipe = TryCast(Node, AnalysisRecipe)
            Dim size As Size = If(analysis IsNot Nothing AndAlso Not analysis.SourceSize.IsEmpty, analysis.SourceSize, New Size(1024, 768))
            Dim bmp As New Bitmap(size.Width, size.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp), font As New Font(FontFamily.GenericSansSerif, 10)
                g.Clear(Color.DimGray)
                For Each roi As ROI In Node.Descendants.OfType(Of ROI)()
                    If roi.NormalizedRectangle Is Nothing Then Continue For
                    Dim r As Rectangle = roi.NormalizedRectangle.AbsoluteRectangle(size)
                    Dim m As Single(,) = Map(roi.Data)
                    If m IsNot Nothing Then
                        Using img As Bitmap = Grey(m)
                            g.DrawImage(img, r)
                        End Using
                    End If
                    Dim colour As Color
                    Select Case roi.GaugeResultSummary
                        Case GaugeResultSummaryValue.FAIL : colour = Color.Red
                        Case GaugeResultSummaryValue.WARNING : colour = Color.Yellow
                        Case GaugeResultSummaryValue.PASS : colour = Color.LimeGreen
                        Case Else : colour = Color.White
                    End Select
                    Using p As New Pen(colour, 2)
                        g.DrawRectangle(p, r)
                    End Using
                    g.DrawString(roi.Name, font, Brushes.White, r.X + 2, r.Y + 2)
                Next
            End Using
            Return bmp
        End Function
    End Module

End Namespace
