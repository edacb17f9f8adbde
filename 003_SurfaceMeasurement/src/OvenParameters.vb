Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

''' <summary>
''' The panel of the oven's heater settings: top heater on / off, its feedback thermocouple and
''' setpoint offset, the bottom heater power output limit and the oven performance (the balance of
''' the inner and outer bottom heaters). A setting that the profile sets itself is shown as "Per
''' profile" and cannot be changed (its UserConfigurable is False).
''' </summary>
Public Class OvenParameters
    Implements IDisposable

    Private mPanel As Panel
    Private chkTopHeaterEnabled As CheckBox
    Private cmbTopHeaterFeedbackThermocouple As ComboBox
    Private nudTopHeaterSetpointOffset As NumericUpDown
    Private nudBottomHeaterPowerOutputLimit As NumericUpDown
    Private cmbOvenPerformance As ComboBox
    Private nudInnerMaxPower As NumericUpDown
    Private nudOuterMaxPower As NumericUpDown

    ''' <summary>The Custom inner / outer limits, kept while a preset is shown.</summary>
    Private mCustomInner As Integer = 100
    ''' <summary>
    ''' Kept apart from the up-downs, so switching to a preset and back to Custom brings back the
    ''' user's numbers.
    ''' </summary>
    Private mCustomOuter As Integer = 100
    ''' <summary>
    ''' True only while ShowInnerOuterMaxPower writes the up-downs, so that preset numbers are not
    ''' stored as Custom values.
    ''' </summary>
    Private mShowingPreset As Boolean
    ''' <summary>
    ''' One tool tip serves every per-profile editor and is disposed with the panel.
    ''' </summary>
    Private mToolTip As New ToolTip
    ''' <summary>
    ''' All four flags start True, so every editor starts enabled until the caller marks a setting
    ''' as per profile.
    ''' </summary>
    Private mTopHeaterEnabledUserConfigurable As Boolean = True
    Private mTopHeaterSetpointOffsetUserConfigurable As Boolean = True
    Private mBottomHeaterPowerOutputLimitUserConfigurable As Boolean = True
    Private mOvenPerformanceUserConfigurable As Boolean = True

    Public Sub New()
        mPanel = New Panel With {.Size = New Size(330, 172)}
        chkTopHeaterEnabled = New CheckBox With {.Text = "Top Heater Enabled", .AutoSize = True, .Location = New Point(8, 8)}
        cmbTopHeaterFeedbackThermocouple = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(220, 34), .Width = 100}
        ' The combo holds the enum values in the order Enum.GetValues returns them, and the first
        ' one is selected.
        For Each tc As InputProfileStep.FeedbackThermocoupleValue In [Enum].GetValues(GetType(InputProfileStep.FeedbackThermocoupleValue))
            cmbTopHeaterFeedbackThermocouple.Items.Add(tc)
        Next
        cmbTopHeaterFeedbackThermocouple.SelectedIndex = 0
        ' The offset is limited to ±25 °C; the setter clamps to these limits.
        nudTopHeaterSetpointOffset = New NumericUpDown With {.Minimum = -25, .Maximum = 25, .Location = New Point(220, 62), .Width = 100}
        ' The limit is a percentage from 0 to 100 and starts at 100.
        nudBottomHeaterPowerOutputLimit = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Value = 100, .Location = New Point(220, 90), .Width = 100}
        cmbOvenPerformance = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(220, 118), .Width = 100}
        For Each p As frmThermalProfiler.AXP2OvenPerformanceValue In [Enum].GetValues(GetType(frmThermalProfiler.AXP2OvenPerformanceValue))
            cmbOvenPerformance.Items.Add(p)
        Next
        ' Both start at 0 until the constructor's OvenPerformance assignment fills them.
        nudInnerMaxPower = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Location = New Point(220, 146), .Width = 48}
        nudOuterMaxPower = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Location = New Point(272, 146), .Width = 48}
        AddHandler cmbOvenPerformance.SelectedIndexChanged, AddressOf cmbOvenPerformance_SelectedIndexChanged
        AddHandler nudInnerMaxPower.ValueChanged, AddressOf nudCustomMaxPower_ValueChanged
        AddHandler nudOuterMaxPower.ValueChanged, AddressOf nudCustomMaxPower_ValueChanged

        mPanel.Controls.Add(chkTopHeaterEnabled)
        AddRow("Top Heater Feedback Thermocouple", cmbTopHeaterFeedbackThermocouple)
        AddRow("Top Heater Setpoint Offset (°C)", nudTopHeaterSetpointOffset)
        AddRow("Bottom Heater Power Output Limit (%)", nudBottomHeaterPowerOutputLimit)
        AddRow("Oven Performance", cmbOvenPerformance)
        ' The one label covers both inner and outer; the outer up-down is added on its own beside
        ' it.
        AddRow("Inner / Outer Max Power (%)", nudInnerMaxPower)
        mPanel.Controls.Add(nudOuterMaxPower)
        ' Standard shows its preset limits, and mShowingPreset keeps mCustomInner and mCustomOuter
        ' at 100.
        OvenPerformance = frmThermalProfiler.AXP2OvenPerformanceValue.Standard
    End Sub

    Private Sub AddRow(ByVal Caption As String, ByVal Editor As Control)
        ' The label is placed 3 pixels below the editor's top, so its text lines up with the
        ' editor's text.
        mPanel.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Location = New Point(8, Editor.Top + 3)})
        mPanel.Controls.Add(Editor)
    End Sub

    Public ReadOnly Property Control As Panel
        Get
            Return mPanel
        End Get
    End Property

#Region "Top Heater"
    Public Property TopHeaterEnabled As Boolean
        Get
            Return chkTopHeaterEnabled.Checked
        End Get
        Set(value As Boolean)
            chkTopHeaterEnabled.Checked = value
        End Set
    End Property

    Public Property TopHeaterEnabledUserConfigurable As Boolean
        Get
            Return mTopHeaterEnabledUserConfigurable
        End Get
        Set(value As Boolean)
            mTopHeaterEnabledUserConfigurable = value
            ' This setting only disables the check box and changes its caption; unlike the others,
            ' it sets no tool tip.
            chkTopHeaterEnabled.Enabled = value
            chkTopHeaterEnabled.Text = If(value, "Top Heater Enabled", "Top Heater Enabled (per profile)")
        End Set
    End Property

    Public Property TopHeaterFeedbackThermocouple As InputProfileStep.FeedbackThermocoupleValue
        Get
            ' With nothing selected, CType turns Nothing into the enum's zero value.
            Return CType(cmbTopHeaterFeedbackThermocouple.SelectedItem, InputProfileStep.FeedbackThermocoupleValue)
        End Get
        Set(value As InputProfileStep.FeedbackThermocoupleValue)
            cmbTopHeaterFeedbackThermocouple.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Only the combo's Enabled state; it is not tied to the offset's UserConfigurable flag.
    ''' </summary>
    Public Property TopHeaterFeedbackThermocoupleEnabled As Boolean
        Get
            Return cmbTopHeaterFeedbackThermocouple.Enabled
        End Get
        Set(value As Boolean)
            cmbTopHeaterFeedbackThermocouple.Enabled = value
        End Set
    End Property

    Public Property TopHeaterSetpointOffset As Single_w_temperature
        Get
            Return New Single_w_temperature(CSng(nudTopHeaterSetpointOffset.Value), units.temperature.celsius)
        End Get
        Set(value As Single_w_temperature)
            ' The value is converted to Celsius whatever its unit, then clamped, because
            ' NumericUpDown.Value throws outside Minimum to Maximum; for example, 40 °C shows as
            ' 25.
            Dim c As Decimal = CDec(value.val_as(units.temperature.celsius))
            nudTopHeaterSetpointOffset.Value = Math.Min(Math.Max(c, nudTopHeaterSetpointOffset.Minimum), nudTopHeaterSetpointOffset.Maximum)
        End Set
    End Property

    Public Property TopHeaterSetpointOffsetUserConfigurable As Boolean
        Get
            Return mTopHeaterSetpointOffsetUserConfigurable
        End Get
        Set(value As Boolean)
            mTopHeaterSetpointOffsetUserConfigurable = value
            ' SetPerProfile takes the opposite: not configurable means per profile.
            SetPerProfile(nudTopHeaterSetpointOffset, Not value)
        End Set
    End Property
#End Region

#Region "Bottom Heater"
    Public Property BottomHeaterPowerOutputLimit As Integer
        Get
            Return CInt(nudBottomHeaterPowerOutputLimit.Value)
        End Get
        Set(value As Integer)
            ' The value is clamped to 0 to 100; for example, 120 shows as 100 and -5 as 0.
            nudBottomHeaterPowerOutputLimit.Value = Math.Min(Math.Max(value, 0), 100)
        End Set
    End Property

    Public Property BottomHeaterPowerOutputLimitUserConfigurable As Boolean
        Get
            Return mBottomHeaterPowerOutputLimitUserConfigurable
        End Get
        Set(value As Boolean)
            mBottomHeaterPowerOutputLimitUserConfigurable = value
            SetPerProfile(nudBottomHeaterPowerOutputLimit, Not value)
        End Set
    End Property

    ''' <summary>A preset shows its fixed inner / outer limits; Custom lets the user set them.</summary>
    Public Property OvenPerformance As frmThermalProfiler.AXP2OvenPerformanceValue
        Get
            Return CType(cmbOvenPerformance.SelectedItem, frmThermalProfiler.AXP2OvenPerformanceValue)
        End Get
        Set(value As frmThermalProfiler.AXP2OvenPerformanceValue)
            ' Setting SelectedItem raises SelectedIndexChanged only when the index changes, so the
            ' next call also covers the case where the value is already selected.
            cmbOvenPerformance.SelectedItem = value
            ShowInnerOuterMaxPower()
        End Set
    End Property

    Public Property OvenPerformanceUserConfigurable As Boolean
        Get
            Return mOvenPerformanceUserConfigurable
        End Get
        Set(value As Boolean)
            mOvenPerformanceUserConfigurable = value
            SetPerProfile(cmbOvenPerformance, Not value)
            ' This must run again, because the inner / outer enabled state depends on
            ' configurability as well as on Custom.
            ShowInnerOuterMaxPower()
        End Set
    End Property

    ''' <summary>The limits used when OvenPerformance is Custom.</summary>
    Public Property BottomHeaterInnerOuterCustomMaxPower As frmThermalProfiler.BottomHeaterInnerOuterMaxPower
        Get
            ' Built from the cached fields, which nudCustomMaxPower_ValueChanged keeps in step
            ' with the user's edits.
            Return New frmThermalProfiler.BottomHeaterInnerOuterMaxPower(mCustomInner, mCustomOuter)
        End Get
        Set(value As frmThermalProfiler.BottomHeaterInnerOuterMaxPower)
            mCustomInner = value.Inner
            mCustomOuter = value.Outer
            ' When a preset is selected, the values are only stored, and the up-downs keep showing
            ' the preset.
            ShowInnerOuterMaxPower()
        End Set
    End Property

    Private Sub ShowInnerOuterMaxPower()
        Dim custom As Boolean = (OvenPerformance = frmThermalProfiler.AXP2OvenPerformanceValue.Custom)
        Dim power As frmThermalProfiler.BottomHeaterInnerOuterMaxPower
        If custom Then
            ' For Custom, the up-downs show the cached user values; any other value is looked up
            ' as a fixed preset.
            power = BottomHeaterInnerOuterCustomMaxPower
        Else
            power = frmThermalProfiler.PredefinedBottomHeaterInnerOuterMaxPower(OvenPerformance)
        End If
        ' If a written value equals the current one, no ValueChanged fires; the flag covers the
        ' case where it does fire.
        mShowingPreset = True
        ' A preset or custom value outside 0 to 100 makes this assignment throw.
        nudInnerMaxPower.Value = power.Inner
        nudOuterMaxPower.Value = power.Outer
        mShowingPreset = False
        ' The inner / outer up-downs can be edited only for Custom and only when oven performance
        ' is user configurable.
        nudInnerMaxPower.Enabled = custom AndAlso mOvenPerformanceUserConfigurable
        nudOuterMaxPower.Enabled = custom AndAlso mOvenPerformanceUserConfigurable
    End Sub

    Private Sub cmbOvenPerformance_SelectedIndexChanged(sender As Object, e As EventArgs)
        ShowInnerOuterMaxPower()
    End Sub

    Private Sub nudCustomMaxPower_ValueChanged(sender As Object, e As EventArgs)
        ' Writes made by ShowInnerOuterMaxPower are ignored.
        If mShowingPreset Then Exit Sub
        ' Both values are read on either change, so the cache always holds the pair as shown.
        mCustomInner = CInt(nudInnerMaxPower.Value)
        mCustomOuter = CInt(nudOuterMaxPower.Value)
    End Sub
#End Region

    ''' <summary>A per-profile setting is disabled and says so in its tool tip.</summary>
    Private Sub SetPerProfile(ByVal Editor As Control, ByVal PerProfile As Boolean)
        Editor.Enabled = Not PerProfile
        ' An empty text removes the tool tip when the setting becomes configurable again.
        mToolTip.SetToolTip(Editor, If(PerProfile, "Per profile", String.Empty))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The handlers are detached before disposing, so the panel's own disposal does not call
        ' back into this object.
        RemoveHandler cmbOvenPerformance.SelectedIndexChanged, AddressOf cmbOvenPerformance_SelectedIndexChanged
        RemoveHandler nudInnerMaxPower.ValueChanged, AddressOf nudCustomMaxPower_ValueChanged
        RemoveHandler nudOuterMaxPower.ValueChanged, AddressOf nudCustomMaxPower_ValueChanged
        mToolTip.Dispose()
        mPanel.Dispose()
    End Sub

End Class
