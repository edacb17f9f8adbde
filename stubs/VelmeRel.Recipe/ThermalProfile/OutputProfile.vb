' Stand-in for the maker's VelmeRel.ThermalProfile output profiles (not served by any registry): what a
' profile run recorded step by step (setpoints, thermocouple readings, power outputs, position and
' oven settings), exported as tab-separated text with the columns an export view shows.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports VelmeRel.Utility

Namespace VelmeRel.ThermalProfile

    ''' <summary>One recorded step of a run: the input step it ran plus what the oven measured.</summary>
    Public Class OutputProfileStep
        Inherits InputProfileStep

        Public Sub New()
        End Sub

        ''' <summary>A record of the input step Input, to be filled with the readings.</summary>
        Public Sub New(Input As InputProfileStep)
            MyBase.New(Input)
        End Sub

        ''' <summary>The reading of each thermocouple; a reading without unit means none.</summary>
        Public ReadOnly Property ProcessTemperatures As New List(Of Single_w_temperature)
        ''' <summary>The controlled (process) temperature.</summary>
        Public Property ProcessTemperature As Single_w_temperature = New Single_w_temperature(0, units.temperature.celsius())
        ''' <summary>The output of each heater / cooler power channel, in percent.</summary>
        Public ReadOnly Property PowerOut As New List(Of Single)
        ''' <summary>The stage position, or Nothing.</summary>
        Public Property Position As Single_w_length
        ''' <summary>Whether this step repeats the step before it (the oven held the step).</summary>
        Public Property Repeated As Boolean
        Public Property TopHeaterEnabled As Boolean
        Public Property TopHeaterSetpointOffset As Single
        Public Property BottomHeaterInnerMaxPower As Single
        Public Property BottomHeaterOuterMaxPower As Single
        Public Property BottomHeaterPowerOutputLimit As Single
    End Class

    ''' <summary>One column of an export: shown or not, its header, and a fixed text that replaces its values.</summary>
    Public Class OutputProfileExportColumn
        Public Sub New(Name As String, Visible As Boolean)
            Me.Name = Name
            Me.Visible = Visible
        End Sub

        Public Property Name As String
        Public Property Visible As Boolean
        ''' <summary>When not Nothing, every row shows this text in the column.</summary>
        Public Property StaticValue As String
    End Class

    ''' <summary>The thermocouple spread column: max - min of the active thermocouples.</summary>
    Public Class OutputProfileDeltaTColumn
        Inherits OutputProfileExportColumn

        Public Sub New()
            MyBase.New("TC Delta T (C)", True)
        End Sub

        ''' <summary>0-based indices of the thermocouples taken into the spread.</summary>
        Public ReadOnly Property ActiveThermocouples As New List(Of Integer)
        Public Property Precision As Integer = 1
    End Class

    ''' <summary>Which columns OutputProfile.Export writes and under which headers.</summary>
    Public Class OutputProfileExportView
        Public Property StepIndex As New OutputProfileExportColumn("Step", True)
        Public Property ElapsedTime As New OutputProfileExportColumn("Time (s)", True)
        Public Property Setpoint As New OutputProfileExportColumn("Setpoint (C)", True)
        Public Property ProcessTemperature As New OutputProfileExportColumn("Process (C)", True)
        ''' <summary>One column per thermocouple.</summary>
        Public ReadOnly Property Process As New List(Of OutputProfileExportColumn)
        Public Property TCDeltaT As New OutputProfileDeltaTColumn
        ''' <summary>One column per power output.</summary>
        Public ReadOnly Property PowerOut As New List(Of OutputProfileExportColumn)
        Public Property Position As New OutputProfileExportColumn("Position", False)
        Public Property TopHeaterEnabled As New OutputProfileExportColumn("Top Heater Enabled", False)
        Public Property TopHeaterFeedbackTC As New OutputProfileExportColumn("Top Heater Feedback TC", False)
        Public Property TopHeaterSetpointOffset As New OutputProfileExportColumn("Top Heater Setpoint Offset", False)
        Public Property BottomHeaterInnerMaxPower As New OutputProfileExportColumn("Bottom Heater Inner Max Power", False)
        Public Property BottomHeaterOuterMaxPower As New OutputProfileExportColumn("Bottom Heater Outer Max Power", False)
        Public Property BottomHeaterPowerOutputLimit As New OutputProfileExportColumn("Bottom Heater Power Output Limit", False)
        Public Property Actions As New OutputProfileExportColumn("Actions", True)
    End Class

    ''' <summary>The record of a profile run.</summary>
    Public Class OutputProfile

        Private Shared ReadOnly mSupportedFileType As New List(Of FileType) From {New FileType("txt", "Tab Separated Text"), New FileType("csv", "Comma Separated Values")}

        Public Sub New()
        End Sub

        ''' <summary>A record of a run of Input (its gauges are copied and computed as the run goes).</summary>
        Public Sub New(Input As InputProfile)
            Me.Input = Input
            ProfileGauges.AddRange(New ProfileGaugeList(Input.ProfileGauges))
        End Sub

        Public Shared ReadOnly Property SupportedFileType As List(Of FileType)
            Get
                Return mSupportedFileType
            End Get
        End Property

        Public Property Input As InputProfile
        Public ReadOnly Property Steps As New List(Of OutputProfileStep)
        Public ReadOnly Property ProfileGauges As New ProfileGaugeList

        ''' <summary>Recomputes every profile gauge over the steps so far; returns the indices of those whose value changed.</summary>
        Public Function CalculateGauges() As List(Of Integer)
            Dim changed As New List(Of Integer)
            For i As Integer = 0 To ProfileGauges.Count - 1
                If ProfileGauges(i).Calculate(Steps) Then changed.Add(i)
            Next
            Return changed
        End Function

        ''' <summary>A view with every column this record has: one per thermocouple and power output read.</summary>
        Public Function getDefaultExportView() As OutputProfileExportView
            Dim view As New OutputProfileExportView
            Dim tcCount As Integer = If(Steps.Count = 0, 0, Steps.Max(Function(s) s.ProcessTemperatures.Count))
            For i As Integer = 0 To tcCount - 1
                view.Process.Add(New OutputProfileExportColumn("TC" & (i + 1).ToString(CultureInfo.InvariantCulture) & " (C)", True))
            Next
            Dim powerCount As Integer = If(Steps.Count = 0, 0, Steps.Max(Function(s) s.PowerOut.Count))
            For i As Integer = 0 To powerCount - 1
                view.PowerOut.Add(New OutputProfileExportColumn("Power Out " & (i + 1).ToString(CultureInfo.InvariantCulture) & " (%)", True))
            Next
            view.Position.Visible = Steps.Any(Function(s) s.Position IsNot Nothing)
            Return view
        End Function

        ''' <summary>Writes the record as text: a header line of the visible column names, then one line per step (tabs, or commas for .csv).</summary>
        Public Sub Export(Filename As String, View As OutputProfileExportView)
            If View Is Nothing Then View = getDefaultExportView()
            Dim sep As String = If(Path.GetExtension(Filename).Equals(".csv", StringComparison.OrdinalIgnoreCase), ",", vbTab)
            Dim sb As New StringBuilder
            Dim header As New List(Of String)
            ForEachColumn(View, Sub(c, getValue) header.Add(c.Name))
            sb.AppendLine(String.Join(sep, header))
            For Each s As OutputProfileStep In Steps
                Dim cells As New List(Of String)
                Dim current As OutputProfileStep = s
                ForEachColumn(View, Sub(c, getValue) cells.Add(If(c.StaticValue, getValue(current)).Replace(sep, " ")))
                sb.AppendLine(String.Join(sep, cells))
            Next
            Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(Filename))
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.WriteAllText(Filename, sb.ToString())
        End Sub

        ''' <summary>Calls Visit for each visible column in export order with the function giving its value in a step.</summary>
        Private Shared Sub ForEachColumn(View As OutputProfileExportView, Visit As Action(Of OutputProfileExportColumn, Func(Of OutputProfileStep, String)))
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim add = Sub(c As OutputProfileExportColumn, f As Func(Of OutputProfileStep, String))
                          If c IsNot Nothing AndAlso c.Visible Then Visit(c, f)
                      End Sub
            add(View.StepIndex, Function(s) s.StepIndex.ToString(ci))
            add(View.ElapsedTime, Function(s) s.ElapsedTime.val_as(units.time.second()).ToString("F1", ci))
            add(View.Setpoint, Function(s) If(s.Setpoints.Count = 0, "", s.Setpoints(0).val_as(units.temperature.celsius()).ToString("F1", ci)))
            add(View.ProcessTemperature, Function(s) Celsius(s.ProcessTemperature, 1))
            For i As Integer = 0 To View.Process.Count - 1
                Dim index As Integer = i
                add(View.Process(i), Function(s) If(index < s.ProcessTemperatures.Count, Celsius(s.ProcessTemperatures(index), 1), ""))
            Next
            add(View.TCDeltaT, Function(s)
                                   Dim values As List(Of Single) = View.TCDeltaT.ActiveThermocouples.Distinct().Where(Function(i) i >= 0 AndAlso i < s.ProcessTemperatures.Count AndAlso HasReading(s.ProcessTemperatures(i))).
                                       Select(Function(i) s.ProcessTemperatures(i).val_as(units.temperature.celsius())).ToList()
                                   If values.Count = 0 Then Return ""
                                   Return (values.Max() - values.Min()).ToString("F" & Math.Max(0, View.TCDeltaT.Precision), ci)
                               End Function)
            For i As Integer = 0 To View.PowerOut.Count - 1
                Dim index As Integer = i
                add(View.PowerOut(i), Function(s) If(index < s.PowerOut.Count, s.PowerOut(index).ToString("F1", ci), ""))
            Next
            add(View.Position, Function(s) If(s.Position Is Nothing, "", s.Position.ToString()))
            add(View.TopHeaterEnabled, Function(s) If(s.TopHeaterEnabled, "On", "Off"))
            add(View.TopHeaterFeedbackTC, Function(s) If(s.TopHeaterFeedbackTC.HasValue, s.TopHeaterFeedbackTC.Value.ToString(), ""))
            add(View.TopHeaterSetpointOffset, Function(s) s.TopHeaterSetpointOffset.ToString("F1", ci))
            add(View.BottomHeaterInnerMaxPower, Function(s) s.BottomHeaterInnerMaxPower.ToString("F1", ci))
            add(View.BottomHeaterOuterMaxPower, Function(s) s.BottomHeaterOuterMaxPower.ToString("F1", ci))
            add(View.BottomHeaterPowerOutputLimit, Function(s) s.BottomHeaterPowerOutputLimit.ToString("F1", ci))
            add(View.Actions, Function(s) String.Join(" ", s.ProfileActions.Select(Function(a) a.Action.ToString() & If(a.Value Is Nothing, "", "=" & a.Value.ToString()))))
        End Sub

        Private Shared Function HasReading(T As Single_w_temperature) As Boolean
            Return T IsNot Nothing AndAlso T.unit IsNot Nothing AndAlso Not T.unit.is_none
        End Function

        Private Shared Function Celsius(T As Single_w_temperature, Decimals As Integer) As String
            If Not HasReading(T) Then Return ""
            Return T.val_as(units.temperature.celsius()).ToString("F" & Decimals, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
