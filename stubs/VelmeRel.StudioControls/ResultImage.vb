' Stands in for the maker's Velmerel.StudioControls library: helpers that turn a measured region's
' data into the pictures the result window shows.
Imports Atalasoft.Imaging
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe

Namespace Velmerel.StudioControls

    Friend Module ResultImage

        ''' <summary>
        ''' The camera picture of the measurement: each region's own picture placed where the region
        ''' lies in the SourceSize image, on grey. Nothing when no region holds data.
        ''' </summary>
        Function FullField(ByVal Recipe As AnalysisRecipe) As AtalaImage
            Dim regions = Recipe.Descendants.OfType(Of ROI)().Where(Function(r) TypeOf r.Data Is akx_phase).ToList()
            If regions.Count = 0 Then Return Nothing
            Dim size = Recipe.SourceSize
            If size.IsEmpty Then size = DirectCast(regions(0).Data, akx_phase).size
            Using full As New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height))
                Using g = Graphics.FromImage(full)
                    g.Clear(Color.DimGray)
                    For Each roi In regions
                        Using part = Surface(roi.Data)
                            If part IsNot Nothing Then g.DrawImage(part, roi.NormalizedRectangle.AbsoluteRectangle(size))
                        End Using
                    Next
                End Using
                Return AtalaImage.FromBitmap(full)
            End Using
        End Function

        ''' <summary>The height map of a region's data (its displacement, or the heights of its phase), or Nothing.</summary>
        Function Heights(ByVal Data As Object) As Displacement
            Dim disp = TryCast(Data, akx_disp)
            If disp IsNot Nothing AndAlso disp.disp IsNot Nothing Then Return disp.disp
            Dim phase = TryCast(Data, akx_phase)
            Return If(phase Is Nothing, Nothing, phase.heights())
        End Function

        ''' <summary>The camera picture (mean brightness of the frames) of a region's data, or Nothing.</summary>
        Function Surface(ByVal Data As Object) As Bitmap
            Dim phase = TryCast(Data, akx_phase)
            If phase Is Nothing OrElse phase.intensity.Count = 0 Then Return Nothing
            Return phase.brightness().make_camera_bitmap()
        End Function
    End Module

End Namespace
