Imports System.Text
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

''' <summary>
''' A text summary of the loaded profile (length, setpoint range, acquisitions) and, after a run,
''' of what was recorded (run time, each thermocouple's range, the profile gauge results).
''' </summary>
Public Class frmProfileSummary
    Inherits OkDialog

    Private txtSummary As TextBox

    Public Sub New()
        Text = "Profile Summary"
        ClientSize = New Size(460, 400)
        txtSummary = New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(12, 12), .Size = New Size(436, 340),
            .Font = New Font(FontFamily.GenericMonospace, 9.0F), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        Controls.Add(txtSummary)
    End Sub

    Public Property InputProfileSteps As List(Of InputProfileStep)
    Public Property OutputProfile As OutputProfile

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        txtSummary.Text = Summary()
        ' Clears the selection and puts the caret at the start of the text.
        txtSummary.Select(0, 0)
    End Sub

    Public Function Summary() As String
        Dim sb As New StringBuilder
        sb.AppendLine("Input Profile")
        If InputProfileSteps Is Nothing OrElse InputProfileSteps.Count = 0 Then
            sb.AppendLine("  No profile loaded.")
        Else
            ' The range uses only the first setpoint of each step, and steps with no setpoints are
            ' skipped. For example, steps at 25, 150 and 260 °C print "25 to 260 °C".
            Dim setpoints As List(Of Single) = InputProfileSteps.Where(Function(s) s.Setpoints.Count > 0).Select(Function(s) s.Setpoints(0).val_as(units.temperature.celsius)).ToList
            ' The profile length is the elapsed time of the last step in the list.
            sb.AppendLine("  Steps:     " & InputProfileSteps.Count & " (" & Seconds(InputProfileSteps.Last) & " s)")
            If setpoints.Count > 0 Then sb.AppendLine("  Setpoint:  " & setpoints.Min.ToString("F0") & " to " & setpoints.Max.ToString("F0") & " °C")
            ' An acquisition is any step that carries a SET_TEMPERATURE action. Each one is listed
            ' with a 1-based number, its elapsed seconds and its first setpoint.
            Dim acquisitions As List(Of InputProfileStep) = InputProfileSteps.Where(Function(s) s.ProfileActions.Any(Function(a) a.Action = ProfileActionValue.SET_TEMPERATURE)).ToList
            sb.AppendLine("  Acquisitions: " & acquisitions.Count)
            For i As Integer = 0 To acquisitions.Count - 1
                sb.AppendLine("    " & (i + 1) & ". " & Seconds(acquisitions(i)) & " s at " & acquisitions(i).Setpoints(0).val_as(units.temperature.celsius).ToString("F0") & " °C")
            Next
        End If

        If OutputProfile IsNot Nothing AndAlso OutputProfile.Steps.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine("Output Profile")
            sb.AppendLine("  Steps recorded: " & OutputProfile.Steps.Count & " (" & Seconds(OutputProfile.Steps.Last) & " s)")
            Dim names As List(Of String) = DriverMgr.singleton.drv_temperature_controller.tc_names
            ' The number of thermocouple rows is the largest reading count of any step, so a
            ' thermocouple that is missing from some steps is still reported.
            Dim count As Integer = OutputProfile.Steps.Max(Function(s) s.ProcessTemperatures.Count)
            For tc As Integer = 0 To count - 1
                ' The lambda below reads this per-iteration copy rather than the loop variable.
                Dim index As Integer = tc
                ' Steps are skipped where this thermocouple has no entry, the entry is Nothing or
                ' its unit is none. The range therefore covers only real readings.
                Dim readings As List(Of Single) = OutputProfile.Steps.Where(Function(s) index < s.ProcessTemperatures.Count AndAlso s.ProcessTemperatures(index) IsNot Nothing AndAlso Not s.ProcessTemperatures(index).unit.is_none).
                    Select(Function(s) s.ProcessTemperatures(index).val_as(units.temperature.celsius)).ToList
                ' A thermocouple with no usable reading gets no line at all.
                If readings.Count = 0 Then Continue For
                ' The name comes from the controller's list when it has one for this index;
                ' otherwise it is a 1-based fallback. For example, index 3 with only two names
                ' gives "TC4".
                Dim name As String = If(tc < names.Count, names(tc), "TC" & (tc + 1))
                sb.AppendLine("  " & name.PadRight(12) & readings.Min.ToString("F1") & " to " & readings.Max.ToString("F1") & " °C")
            Next
            If OutputProfile.ProfileGauges.Count > 0 Then
                sb.AppendLine("  Profile Gauges")
                For Each g As ProfileGauge In OutputProfile.ProfileGauges
                    ' A blank Name falls back to Gauge_Name.
                    Dim label As String = If(String.IsNullOrWhiteSpace(g.Name), g.Gauge_Name, g.Name) & " (TC" & g.Thermocouple & ")"
                    Dim value As String = If(g.Value Is Nothing, "n/a", g.Value.ToString)
                    ' The pass or fail result is appended only for gauges that have logic set.
                    sb.AppendLine("    " & label & ": " & value & If(g.Logic = ProfileGauge.LogicValue.none, "", " " & g.Result.ToString))
                Next
            End If
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest whole number, with halves going to the even one. For example,
    ''' 12.5 s becomes 12 and 13.5 s becomes 14.
    ''' </summary>
    Private Shared Function Seconds(ByVal s As InputProfileStep) As Integer
        Return CInt(s.ElapsedTime.val_as(units.time.second))
    End Function

End Class
