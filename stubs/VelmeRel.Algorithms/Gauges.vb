' Stand-in for the maker's VelmeRel.Algorithms gauges (not served by any registry): the values a
' recipe measures over a region, computed from its (filtered) height map; pixels without data (NaN)
' are left out.
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms.Gauges

    Public Enum GaugeName
        ''' <summary>The height range: highest minus lowest point.</summary>
        Coplanarity
        ''' <summary>The height range about the best-fit plane.</summary>
        Warpage
        AverageHeight
        MaximumHeight
        MinimumHeight
        ''' <summary>The mean height of region A minus that of region B.</summary>
        StepHeight
        ''' <summary>The mean relative phase amplitude (0..1), a measure of fringe contrast.</summary>
        AveragePhaseAmplitude
    End Enum

    Public Enum GaugeResultPropertyName
        Primary
        Minimum
        Maximum
        Average
        StandardDeviation
    End Enum

    ''' <summary>The settings of the gauges that have some, by gauge.</summary>
    Public Class GaugePropertyName
        Public Enum StepHeight
            ''' <summary>A NormalizedRectangleWithShape within the region.</summary>
            RegionA
            RegionB
            ''' <summary>Level the data on the plane of region B first.</summary>
            RotateAboutB
            ''' <summary>Give the step without its sign.</summary>
            AbsoluteValue
        End Enum
    End Class

    ''' <summary>The outcome of a gauge: its values by kind, or why it could not be calculated.</summary>
    Public Class GaugeCalculation
        Public ReadOnly Property Values As New Dictionary(Of GaugeResultPropertyName, Single_w_unit)
        Public Property CalculationFailedMsg As String = String.Empty

        Public ReadOnly Property Failed As Boolean
            Get
                Return Not String.IsNullOrEmpty(CalculationFailedMsg)
            End Get
        End Property

        Public ReadOnly Property Primary As Single_w_unit
            Get
                Dim v As Single_w_unit = Nothing
                Values.TryGetValue(GaugeResultPropertyName.Primary, v)
                Return v
            End Get
        End Property
    End Class

    ''' <summary>One gauge: its kind and settings.</summary>
    Public Class Gauge
        Private ReadOnly mName As GaugeName
        Private ReadOnly mProperties As New property_set

        Public Sub New(Name As GaugeName)
            mName = Name
            mProperties.name = Name.ToString()
            If Name = GaugeName.StepHeight Then
                mProperties.add(New property_item(GaugePropertyName.StepHeight.RegionA.ToString(), New NormalizedRectangleWithShape(New NormalizedRectangle(0, 0, 0.25, 1))))
                mProperties.add(New property_item(GaugePropertyName.StepHeight.RegionB.ToString(), New NormalizedRectangleWithShape(New NormalizedRectangle(0.75, 0, 0.25, 1))))
                mProperties.add(New property_item(GaugePropertyName.StepHeight.RotateAboutB.ToString(), False))
                mProperties.add(New property_item(GaugePropertyName.StepHeight.AbsoluteValue.ToString(), False))
            End If
        End Sub

        ''' <summary>A copy of Other with its own settings.</summary>
        Public Sub New(Other As Gauge)
            mName = Other.mName
            mProperties = Other.mProperties.clone()
        End Sub

        Public Shared Function Create(Name As GaugeName) As Gauge
            Return New Gauge(Name)
        End Function

        Public ReadOnly Property name As GaugeName
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property properties As property_set
            Get
                Return mProperties
            End Get
        End Property

        ''' <summary>
        ''' The gauge over Data, the measured data of one region (its heights, or for
        ''' AveragePhaseAmplitude its amplitude); lengths come in the unit of the heights.
        ''' </summary>
        Public Function calculate(Data As akx_phase) As GaugeCalculation
            Dim result As New GaugeCalculation
            If mName = GaugeName.AveragePhaseAmplitude Then
                Dim amplitude As MatrixSingle = Data.relative_amplitude()
                Dim heights As Displacement = Data.heights()
                Dim valid As New List(Of Single)
                For r As Integer = 0 To amplitude.rows - 1
                    For c As Integer = 0 To amplitude.cols - 1
                        If Single.IsNaN(amplitude(r, c)) Then Continue For
                        If heights IsNot Nothing AndAlso r < heights.rows AndAlso c < heights.cols AndAlso Single.IsNaN(heights(r, c)) Then Continue For
                        valid.Add(amplitude(r, c))
                    Next
                Next
                Return Statistics(result, valid, valid.DefaultIfEmpty(0).Average(), units.length.none())
            End If
            Dim map As Displacement = Data.heights()
            If map Is Nothing Then
                result.CalculationFailedMsg = "The data has no heights (no displacement, or phase without a fringe value)."
                Return result
            End If
            Select Case mName
                Case GaugeName.StepHeight
                    Return StepHeight(result, map)
                Case GaugeName.Warpage
                    Dim leveled As New Displacement(map)
                    Dim plane As Double() = Filters.LSFRotate.FitPlane(leveled, Nothing)
                    For r As Integer = 0 To leveled.rows - 1
                        For c As Integer = 0 To leveled.cols - 1
                            leveled(r, c) = CSng(leveled(r, c) - (plane(0) + plane(1) * c + plane(2) * r))
                        Next
                    Next
                    Dim v As List(Of Single) = leveled.valid_values().ToList()
                    Return Statistics(result, v, If(v.Count = 0, 0, v.Max() - v.Min()), map.unit)
            End Select
            Dim values As List(Of Single) = map.valid_values().ToList()
            Dim primary As Single = 0
            If values.Count > 0 Then
                Select Case mName
                    Case GaugeName.Coplanarity : primary = values.Max() - values.Min()
                    Case GaugeName.AverageHeight : primary = CSng(values.Average(Function(x) CDbl(x)))
                    Case GaugeName.MaximumHeight : primary = values.Max()
                    Case GaugeName.MinimumHeight : primary = values.Min()
                End Select
            End If
            Return Statistics(result, values, primary, map.unit)
        End Function

        Private Function StepHeight(Result As GaugeCalculation, Map As Displacement) As GaugeCalculation
            Dim a As NormalizedRectangleWithShape = TryCast(mProperties(GaugePropertyName.StepHeight.RegionA).val_obj, NormalizedRectangleWithShape)
            Dim b As NormalizedRectangleWithShape = TryCast(mProperties(GaugePropertyName.StepHeight.RegionB).val_obj, NormalizedRectangleWithShape)
            If a Is Nothing OrElse b Is Nothing Then
                Result.CalculationFailedMsg = "The step height needs regions A and B."
                Return Result
            End If
            Dim plane As Double() = {0, 0, 0}
            If CBool(mProperties(GaugePropertyName.StepHeight.RotateAboutB).val_obj) Then plane = Filters.LSFRotate.FitPlane(Map, b)
            Dim inA As New List(Of Single), inB As New List(Of Single)
            Dim insideA As Func(Of Integer, Integer, Boolean) = a.Contains(Map.size), insideB As Func(Of Integer, Integer, Boolean) = b.Contains(Map.size)
            For r As Integer = 0 To Map.rows - 1
                For c As Integer = 0 To Map.cols - 1
                    If Single.IsNaN(Map(r, c)) Then Continue For
                    Dim h As Single = CSng(Map(r, c) - (plane(0) + plane(1) * c + plane(2) * r))
                    If insideA(c, r) Then inA.Add(h)
                    If insideB(c, r) Then inB.Add(h)
                Next
            Next
            If inA.Count = 0 OrElse inB.Count = 0 Then
                Result.CalculationFailedMsg = "Region " & If(inA.Count = 0, "A", "B") & " has no data: all its pixels are masked."
                Return Result
            End If
            Dim stepValue As Single = CSng(inA.Average(Function(x) CDbl(x)) - inB.Average(Function(x) CDbl(x)))
            If CBool(mProperties(GaugePropertyName.StepHeight.AbsoluteValue).val_obj) Then stepValue = Math.Abs(stepValue)
            Return Statistics(Result, inA.Concat(inB).ToList(), stepValue, Map.unit)
        End Function

        Private Shared Function Statistics(Result As GaugeCalculation, Values As List(Of Single), Primary As Single, Unit As units.unit) As GaugeCalculation
            If Values.Count = 0 Then
                Result.CalculationFailedMsg = "The region has no data: all its pixels are masked."
                Return Result
            End If
            Dim mean As Double = Values.Average(Function(x) CDbl(x))
            Result.Values(GaugeResultPropertyName.Primary) = New Single_w_unit(Primary, Unit)
            Result.Values(GaugeResultPropertyName.Minimum) = New Single_w_unit(Values.Min(), Unit)
            Result.Values(GaugeResultPropertyName.Maximum) = New Single_w_unit(Values.Max(), Unit)
            Result.Values(GaugeResultPropertyName.Average) = New Single_w_unit(CSng(mean), Unit)
            Result.Values(GaugeResultPropertyName.StandardDeviation) = New Single_w_unit(CSng(Math.Sqrt(Values.Average(Function(x) (x - mean) ^ 2))), Unit)
            Return Result
        End Function

        Public Overrides Function ToString() As String
            Return mName.ToString()
        End Function
    End Class

End Namespace
