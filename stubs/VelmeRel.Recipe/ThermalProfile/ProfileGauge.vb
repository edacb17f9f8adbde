' Stand-in for the maker's VelmeRel.ThermalProfile profile gauges (not served by any registry): a
' profile gauge measures one thermocouple's curve during a run (its peak, its time above a
' temperature) and grades the value against a limit.
Imports System.Globalization
Imports System.Xml
Imports VelmeRel.Utility

Namespace VelmeRel.ThermalProfile

    Public Class ProfileGauge

        ''' <summary>How the value is graded; none only logs it.</summary>
        Public Enum LogicValue
            none
            LessThan
            GreaterThan
        End Enum

        Public Enum PassFailValue
            Invalid
            NotCalculated
            Pass
            Fail
        End Enum

        ''' <summary>The gauges this stand-in computes (Gauge_Name).</summary>
        Public Enum GaugeKindValue
            MaximumTemperature
            MinimumTemperature
            TimeAboveTemperature
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Other As ProfileGauge)
            Thermocouple = Other.Thermocouple
            Gauge_Name = Other.Gauge_Name
            Name = Other.Name
            Parameter = Other.Parameter
            Logic = Other.Logic
            Limit = Other.Limit
            NominalResult = Other.NominalResult
            Value = Other.Value
            Result = Other.Result
        End Sub

        ''' <summary>The thermocouple measured, 1-based.</summary>
        Public Property Thermocouple As Integer = 1
        ''' <summary>The gauge, a GaugeKindValue name ("TimeAboveTemperature").</summary>
        Public Property Gauge_Name As String = GaugeKindValue.MaximumTemperature.ToString()
        ''' <summary>The user's name for this gauge, or empty.</summary>
        Public Property Name As String = ""
        ''' <summary>The input of the gauge: the temperature for TimeAboveTemperature, else Nothing.</summary>
        Public Property Parameter As Single_w_temperature
        Public Property Logic As LogicValue = LogicValue.none
        ''' <summary>The limit Logic grades against, in the gauge's unit.</summary>
        Public Property Limit As Single
        ''' <summary>The nominal (target) value; a value without unit means none.</summary>
        Public Property NominalResult As Single_w_unit = New Single_w_unit(0, units.time.none())

        ''' <summary>The last computed value, or Nothing before any calculation.</summary>
        Public Property Value As Single_w_unit
        Public Property Result As PassFailValue = PassFailValue.NotCalculated

        Public ReadOnly Property Kind As GaugeKindValue
            Get
                Return InputProfile.ParseEnum(Of GaugeKindValue)(Gauge_Name)
            End Get
        End Property

        ''' <summary>The unit of the value: seconds for TimeAboveTemperature, else °C.</summary>
        Public ReadOnly Property Unit As units.unit
            Get
                Select Case Kind
                    Case GaugeKindValue.TimeAboveTemperature
                        Return units.time.second()
                    Case Else
                        Return units.temperature.celsius()
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Computes the gauge over the steps of a run so far and grades it. Steps whose reading of this
        ''' thermocouple has no unit (no reading) are skipped. Returns whether the value changed.
        ''' </summary>
        Public Function Calculate(Steps As IEnumerable(Of OutputProfileStep)) As Boolean
            Dim samples As New List(Of KeyValuePair(Of Single, Single))
            For Each s As OutputProfileStep In Steps
                If Thermocouple < 1 OrElse Thermocouple > s.ProcessTemperatures.Count Then Continue For
                Dim t As Single_w_temperature = s.ProcessTemperatures(Thermocouple - 1)
                If t Is Nothing OrElse t.unit Is Nothing OrElse t.unit.is_none Then Continue For
                samples.Add(New KeyValuePair(Of Single, Single)(s.ElapsedTime.val_as(units.time.second()), t.val_as(units.temperature.celsius())))
            Next
            Dim old As String = If(Value Is Nothing, "", Value.ToString())
            If samples.Count = 0 Then
                Value = Nothing
                Result = If(Thermocouple < 1, PassFailValue.Invalid, PassFailValue.NotCalculated)
                Return old <> ""
            End If
            Dim v As Single
            Select Case Kind
                Case GaugeKindValue.MaximumTemperature
                    v = samples.Max(Function(p) p.Value)
                Case GaugeKindValue.MinimumTemperature
                    v = samples.Min(Function(p) p.Value)
                Case GaugeKindValue.TimeAboveTemperature
                    Dim above As Single = If(Parameter Is Nothing, 0, Parameter.val_as(units.temperature.celsius()))
                    For i As Integer = 1 To samples.Count - 1
                        If samples(i).Value > above Then v += samples(i).Key - samples(i - 1).Key
                    Next
            End Select
            Value = New Single_w_unit(v, Unit)
            Select Case Logic
                Case LogicValue.LessThan
                    Result = If(v < Limit, PassFailValue.Pass, PassFailValue.Fail)
                Case LogicValue.GreaterThan
                    Result = If(v > Limit, PassFailValue.Pass, PassFailValue.Fail)
                Case Else
                    Result = PassFailValue.NotCalculated
            End Select
            Return old <> Value.ToString()
        End Function

        ''' <summary>The passing criteria as text ("&lt; 245 °C"), or "Data logging".</summary>
        Public ReadOnly Property PassingCriteria As String
            Get
                Select Case Logic
                    Case LogicValue.LessThan
                        Return "< " & Limit.ToString(CultureInfo.InvariantCulture) & " " & Unit.abbr
                    Case LogicValue.GreaterThan
                        Return "> " & Limit.ToString(CultureInfo.InvariantCulture) & " " & Unit.abbr
                    Case Else
                        Return "Data logging"
                End Select
            End Get
        End Property

        ''' <summary>Thermocouple, gauge, name, input parameters, passing criteria, nominal result ("none" without one), logic (comma separated).</summary>
        Public Overrides Function ToString() As String
            Dim input As String = If(Parameter Is Nothing, "", "Above " & Parameter.ToString())
            Dim nominal As String = If(NominalResult Is Nothing OrElse NominalResult.unit Is Nothing OrElse NominalResult.unit.is_none, "none", "nominal " & NominalResult.ToString())
            Return String.Join(",", {Thermocouple.ToString(CultureInfo.InvariantCulture), Gauge_Name, Clean(Name), input, PassingCriteria, nominal, Logic.ToString()})
        End Function

        Private Shared Function Clean(Text As String) As String
            Return If(Text, "").Replace(",", " ")
        End Function

        ' <ProfileGauge Thermocouple="1" Gauge="TimeAboveTemperature" Name="TAL" Parameter="217 C"
        '               Logic="GreaterThan" Limit="60" Nominal="90 s" />
        Friend Function ToXmlElement(Doc As XmlDocument) As XmlElement
            Dim e As XmlElement = Doc.CreateElement("ProfileGauge")
            e.SetAttribute("Thermocouple", Thermocouple.ToString(CultureInfo.InvariantCulture))
            e.SetAttribute("Gauge", Gauge_Name)
            If Name <> "" Then e.SetAttribute("Name", Name)
            If Parameter IsNot Nothing Then e.SetAttribute("Parameter", Parameter.ToString())
            e.SetAttribute("Logic", Logic.ToString())
            e.SetAttribute("Limit", Limit.ToString(CultureInfo.InvariantCulture))
            If NominalResult IsNot Nothing AndAlso NominalResult.unit IsNot Nothing AndAlso Not NominalResult.unit.is_none Then e.SetAttribute("Nominal", NominalResult.ToString())
            Return e
        End Function

        Friend Shared Function FromXmlElement(E As XmlElement) As ProfileGauge
            Dim g As New ProfileGauge With {
                .Thermocouple = Integer.Parse(E.GetAttribute("Thermocouple"), CultureInfo.InvariantCulture),
                .Gauge_Name = InputProfile.ParseEnum(Of GaugeKindValue)(E.GetAttribute("Gauge")).ToString(),
                .Name = E.GetAttribute("Name")}
            If E.HasAttribute("Parameter") Then g.Parameter = New Single_w_temperature(E.GetAttribute("Parameter"))
            If E.HasAttribute("Logic") Then g.Logic = InputProfile.ParseEnum(Of LogicValue)(E.GetAttribute("Logic"))
            If E.HasAttribute("Limit") Then g.Limit = Single.Parse(E.GetAttribute("Limit"), CultureInfo.InvariantCulture)
            If E.HasAttribute("Nominal") Then g.NominalResult = InputProfile.ParseValue(E.GetAttribute("Nominal"))
            Return g
        End Function
    End Class

    Public Class ProfileGaugeList
        Inherits List(Of ProfileGauge)

        Public Sub New()
        End Sub

        Public Sub New(Other As IEnumerable(Of ProfileGauge))
            For Each g As ProfileGauge In Other
                Add(New ProfileGauge(g))
            Next
        End Sub
    End Class

End Namespace
