Imports VelmeRel.Controls

''' <summary>
''' Edits the phase amplitude threshold (PAT) between 0 (no threshold) and the camera's largest
''' phase amplitude, with a slider and a number box that follow each other, and the choice to
''' apply it to all regions.
''' </summary>
Public Class frmPhaseAmplitude
    Inherits OkCancelDialog
    Implements IfrmPhaseAmplitude

    Private lblThreshold As Label
    Private nudThreshold As NumericUpDown
    Private tbarThreshold As TrackBar
    Private chkAllRegions As CheckBox

    ''' <param name="MaximumThreshold">The largest phase amplitude, the top of the range.</param>
    Public Sub New(ByVal MaximumThreshold As Single)
        Me.Text = "Phase Amplitude Threshold"
        Me.ClientSize = New Size(340, 160)

        lblThreshold = New Label With {.AutoSize = True, .Location = New Point(16, 16),
                                       .Text = "Threshold (0 = off, " & MaximumThreshold.ToString("F1") & " = maximum)"}
        Me.Controls.Add(lblThreshold)

        nudThreshold = New NumericUpDown With {.Location = New Point(246, 40), .Width = 78, .DecimalPlaces = 1, .Increment = 0.1D,
                                               .Minimum = 0, .Maximum = CDec(Math.Round(Math.Max(MaximumThreshold, 0), 1))}
        AddHandler nudThreshold.ValueChanged, AddressOf nudThreshold_ValueChanged
        Me.Controls.Add(nudThreshold)

        ' The slider works in tenths, as the box shows them.
        tbarThreshold = New TrackBar With {.Location = New Point(10, 38), .Width = 228, .Minimum = 0, .Maximum = CInt(nudThreshold.Maximum * 10), .TickStyle = TickStyle.None}
        tbarThreshold.LargeChange = Math.Max(1, tbarThreshold.Maximum \ 10)
        AddHandler tbarThreshold.Scroll, AddressOf tbarThreshold_Scroll
        Me.Controls.Add(tbarThreshold)

        chkAllRegions = New CheckBox With {.Text = "Apply to all regions", .AutoSize = True, .Location = New Point(16, 84)}
        Me.Controls.Add(chkAllRegions)
    End Sub

    ''' <summary>A value outside the range is brought to the nearest limit.</summary>
    Public Property Threshold() As Single Implements IfrmPhaseAmplitude.Threshold
        Get
            Return CSng(nudThreshold.Value)
        End Get
        Set(ByVal value As Single)
            nudThreshold.Value = Math.Min(Math.Max(CDec(Math.Round(value, 1)), nudThreshold.Minimum), nudThreshold.Maximum)
        End Set
    End Property

    Public Property AllRegions() As Boolean Implements IfrmPhaseAmplitude.AllRegions
        Get
            Return chkAllRegions.Checked
        End Get
        Set(ByVal value As Boolean)
            chkAllRegions.Checked = value
        End Set
    End Property

    Public Property AllRegionsOptionEnabled() As Boolean Implements IfrmPhaseAmplitude.AllRegionsOptionEnabled
        Get
            Return chkAllRegions.Visible
        End Get
        Set(ByVal value As Boolean)
            chkAllRegions.Visible = value
        End Set
    End Property

    Private Function IfrmPhaseAmplitude_ShowDialog() As DialogResult Implements IfrmPhaseAmplitude.ShowDialog
        Return Me.ShowDialog()
    End Function

    Private Sub nudThreshold_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        tbarThreshold.Value = CInt(nudThreshold.Value * 10)
    End Sub

    Private Sub tbarThreshold_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        nudThreshold.Value = CDec(tbarThreshold.Value) / 10
    End Sub

End Class
