' Stand-in support for the measurement pipeline of the maker's analysis engine (not served by any
' registry): the data a region of a recipe gets (the data file cropped to the region's shape, with
' the region's filters applied) and its gauges calculated on it (VelmeRel.Algorithms.Gauges).
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe

Namespace VelmeRel.Engine

    Friend NotInheritable Class RegionData

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The measured data of Region: the current data file (or, without one, the flat part: the
        ''' frames with zero heights) cropped to the region, its phase filters and then its
        ''' displacement filters applied.
        ''' </summary>
        Public Shared Function Make(Region As ROI, Data As SimulatedDataFile, Frames As List(Of Intensity16), Size As Size) As akx_disp
            Dim full As akx_phase
            If Data Is Nothing Then
                Dim flat As New Displacement(Size.Width, Size.Height, VelmeRel.Utility.units.length.micron())
                full = New akx_disp(flat) With {.intensity = Frames}
            ElseIf Data.Disp IsNot Nothing Then
                full = Data.Disp
            Else
                full = Data.Phase
            End If
            full = SimulatedCameraTrigger.OnZStage(full)
            Dim shape As NormalizedRectangleWithShape = Region.NormalizedRectangle
            Dim cropped As akx_phase = If(shape Is Nothing, New akx_phase(full), full.crop(shape))
            If cropped.amplitude Is Nothing AndAlso cropped.intensity.Count >= 3 Then cropped.amplitude = PhaseAmplitude(cropped.intensity)
            For Each f As Filters.IFilter In Region.EffectivePhaseFilters
                f.apply(cropped)
            Next
            ' While its filters run the data knows where it lies in the full field (a volumetric
            ' calibration is per camera pixel): the box the crop took, centred where a rotated shape is.
            Dim box As Rectangle = If(shape Is Nothing, New Rectangle(Point.Empty, full.size), shape.AbsoluteRectangle(full.size))
            box.Offset((box.Width - cropped.size.Width) \ 2, (box.Height - cropped.size.Height) \ 2)
            Dim result As New akx_disp(cropped) With {.ROI = New Rectangle(box.Location, cropped.size)}
            For Each f As Filters.IFilter In Region.EffectiveDisplacementFilters
                f.apply(result)
            Next
            result.ROI = Nothing
            Return result
        End Function

        ''' <summary>
        ''' The phase amplitude (fringe modulation) of N phase-shifted frames at each pixel,
        ''' (2/N) |Σ I_k e^(-2πik/N)|, in the camera's 12-bit units (the phase-amplitude threshold's).
        ''' </summary>
        Private Shared Function PhaseAmplitude(Frames As List(Of Intensity16)) As MatrixSingle
            Dim n As Integer = Frames.Count
            Dim result As New MatrixSingle(Frames(0).cols, Frames(0).rows)
            For r As Integer = 0 To result.rows - 1
                For c As Integer = 0 To result.cols - 1
                    Dim re As Double = 0, im As Double = 0
                    For k As Integer = 0 To n - 1
                        Dim v As Double = Frames(k)(r, c) * 2.0 ^ (12 - Frames(k).ValidBits)
                        re += v * Math.Cos(2 * Math.PI * k / n)
                        im -= v * Math.Sin(2 * Math.PI * k / n)
                    Next
                    result(r, c) = CSng(2 / n * Math.Sqrt(re * re + im * im))
                Next
            Next
            Return result
        End Function

        ''' <summary>The gauges of Region: its own and those of the groups above it.</summary>
        Public Shared Function Gauges(Region As ROI) As List(Of AnalysisGaugeDefinition)
            Dim result As New List(Of AnalysisGaugeDefinition)
            Dim node As AnalysisRecipeBase = Region
            Do While node IsNot Nothing
                result.AddRange(node.LocalGauges)
                node = node.Parent
            Loop
            Return result
        End Function

        Public Shared Function Calculate(Definition As AnalysisGaugeDefinition, Data As Object) As AnalysisGaugeResult
            Try
                Dim calculation As VelmeRel.Algorithms.Gauges.GaugeCalculation = Definition.Gauge.calculate(DirectCast(Data, akx_phase))
                If calculation.Failed Then Return New AnalysisGaugeResult(Definition, calculation.CalculationFailedMsg)
                Return New AnalysisGaugeResult(Definition, calculation.Primary)
            Catch ex As Exception
                Return New AnalysisGaugeResult(Definition, ex.Message)
            End Try
        End Function

    End Class

End Namespace
