' Stand-in for the maker's VelmeRel.Recipe gauge definitions and results (not served by any
' registry): a recipe node names the gauges to compute (VelmeRel.Algorithms.Gauges does the
' computing) with their limits; after a measurement each node holds one result per gauge.
Imports System.Globalization
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    ''' <summary>Overall pass / warn / fail of a node's gauges.</summary>
    Public Enum GaugeResultSummaryValue
        NONE
        PASS
        WARNING
        FAIL
    End Enum

    ''' <summary>One gauge to compute on a node: which gauge, its display name, unit, precision and limits.</summary>
    Public Class AnalysisGaugeDefinition
        Private mName As String

        ''' <summary>A gauge of this kind ("Coplanarity", "StepHeight" ...), named as its kind.</summary>
        Public Sub New(Gauge As String)
            Me.New(Gauge, Gauge)
        End Sub

        Public Sub New(Gauge As Gauges.GaugeName)
            Me.New(Gauge.ToString())
        End Sub

        ''' <summary>A gauge of kind Gauge shown under Name ("StepHeight", "Measured Offset").</summary>
        Public Sub New(Gauge As String, Name As String)
            Me.Gauge = Gauges.Gauge.Create(CType([Enum].Parse(GetType(Gauges.GaugeName), Gauge, True), Gauges.GaugeName))
            mName = Name
        End Sub

        ''' <summary>A copy of Other; with CopyGaugeSettings the gauge's own settings are copied too, else it starts from defaults.</summary>
        Public Sub New(Other As AnalysisGaugeDefinition, CopyGaugeSettings As Boolean)
            Gauge = If(CopyGaugeSettings, New Gauges.Gauge(Other.Gauge), Gauges.Gauge.Create(Other.Gauge.name))
            mName = Other.mName
            Unit = Other.Unit
            Precision = Other.Precision
            LimitFailLow = Other.LimitFailLow
            LimitFailHigh = Other.LimitFailHigh
            LimitWarnLow = Other.LimitWarnLow
            LimitWarnHigh = Other.LimitWarnHigh
        End Sub

        ''' <summary>The gauge itself (kind and settings) that VelmeRel.Algorithms.Gauges computes.</summary>
        Public Property Gauge As Gauges.Gauge

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property

        ''' <summary>The unit results are reported in; Nothing keeps the unit the gauge computes in.</summary>
        Public Property Unit As units.unit

        ''' <summary>Decimals of FormattedValue.</summary>
        Public Property Precision As Integer = 3

        ''' <summary>Limits; a result outside a fail limit fails, outside a warn limit warns. Nothing is no limit.</summary>
        Public Property LimitFailLow As Single_w_unit
        Public Property LimitFailHigh As Single_w_unit
        Public Property LimitWarnLow As Single_w_unit
        Public Property LimitWarnHigh As Single_w_unit

        ''' <summary>Grades Value against the limits.</summary>
        Public Function Grade(Value As Single_w_unit) As AnalysisGaugeResult.GaugeResult
            If Value Is Nothing OrElse Single.IsNaN(Value.val) Then Return AnalysisGaugeResult.GaugeResult.NaN
            If Outside(Value, LimitFailLow, LimitFailHigh) Then Return AnalysisGaugeResult.GaugeResult.Fail
            If Outside(Value, LimitWarnLow, LimitWarnHigh) Then Return AnalysisGaugeResult.GaugeResult.Warning
            Return AnalysisGaugeResult.GaugeResult.Pass
        End Function

        Private Shared Function Outside(Value As Single_w_unit, Low As Single_w_unit, High As Single_w_unit) As Boolean
            If Low IsNot Nothing AndAlso Value.val < InUnit(Low, Value.unit) Then Return True
            If High IsNot Nothing AndAlso Value.val > InUnit(High, Value.unit) Then Return True
            Return False
        End Function

        Private Shared Function InUnit(Limit As Single_w_unit, Target As units.unit) As Single
            If Target Is Nothing OrElse Target.is_none OrElse Limit.unit Is Nothing OrElse Limit.unit.is_none Then Return Limit.val
            Return Limit.val_as(Target)
        End Function

        Public Overrides Function ToString() As String
            Return mName
        End Function
    End Class

    ''' <summary>The computed value of one gauge on one node, graded against its definition's limits.</summary>
    Public Class AnalysisGaugeResult

        Public Enum GaugeResult
            NaN = 0
            Pass = 1
            Minimize = 2
            Warning = 3
            Fail = 4
        End Enum

        ''' <summary>A result computed for Definition: Value graded against its limits (converted to its unit).</summary>
        Public Sub New(Definition As AnalysisGaugeDefinition, Value As Single_w_unit)
            GaugeDef = Definition
            If Value IsNot Nothing AndAlso Definition.Unit IsNot Nothing AndAlso Not Definition.Unit.is_none AndAlso
               Value.unit IsNot Nothing AndAlso Not Value.unit.is_none AndAlso Value.unit.GetType() Is Definition.Unit.GetType() Then
                Value = New Single_w_unit(Value.val_as(Definition.Unit), Definition.Unit)
            End If
            Me.Value = Value
            Calculated = Value IsNot Nothing AndAlso Not Single.IsNaN(Value.val)
            Result = Definition.Grade(Value)
        End Sub

        ''' <summary>A result for Definition whose calculation failed with Message.</summary>
        Public Sub New(Definition As AnalysisGaugeDefinition, FailedMessage As String)
            GaugeDef = Definition
            Calculated = False
            CalculationFailedMsg = If(FailedMessage, "")
            Result = GaugeResult.NaN
        End Sub

        Public Sub New(Other As AnalysisGaugeResult)
            GaugeDef = Other.GaugeDef
            Value = Other.Value
            Calculated = Other.Calculated
            CalculationFailedMsg = Other.CalculationFailedMsg
            Result = Other.Result
        End Sub

        Public ReadOnly Property GaugeDef As AnalysisGaugeDefinition
        Public ReadOnly Property Value As Single_w_unit
        Public ReadOnly Property Calculated As Boolean
        Public ReadOnly Property CalculationFailedMsg As String = ""
        Public ReadOnly Property Result As GaugeResult

        Public ReadOnly Property Failed As Boolean
            Get
                Return Result = GaugeResult.Fail
            End Get
        End Property

        ''' <summary>The value by result property; this stand-in computes the primary value only.</summary>
        Public ReadOnly Property Value2(PropertyName As Gauges.GaugeResultPropertyName) As Single_w_unit
            Get
                Return Value
            End Get
        End Property

        ''' <summary>The value with the definition's number of decimals, without unit ("0.125"), or "NaN".</summary>
        Public ReadOnly Property FormattedValue As String
            Get
                If Not Calculated Then Return "NaN"
                Return Value.val.ToString("F" & Math.Max(0, GaugeDef.Precision), CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GaugeDef.Name & " = " & FormattedValue
        End Function
    End Class

    ''' <summary>Analysis results kept in order (one AnalysisRecipe per acquisition).</summary>
    Public Class AnalysisResultList
        Inherits List(Of AnalysisRecipe)

        Public Sub New()
        End Sub

        Public Sub New(Results As IEnumerable(Of AnalysisRecipe))
            MyBase.New(Results)
        End Sub
    End Class

End Namespace
