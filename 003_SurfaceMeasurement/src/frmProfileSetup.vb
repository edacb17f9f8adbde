Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.ThermalProfile
Imports VelmeRel.ThermalProfile.Utility
Imports VelmeRel.Utility
Imports VelmeRel.Utility.StringExtensions

''' <summary>
''' The settings of a profile run, asked for when the user starts one: control criteria and error
''' band, power output limit, oven parameters, the thermocouples in use, the controller options the
''' station has, the profile gauges and the autosave settings (output path, file names, test id).
''' The caller shows only what the station supports (the *Visible properties). On OK the autosave
''' settings are validated and the choices are written to UserConfiguration, from which the caller
''' configures the controller; settings the profile sets itself (AutomatedProfileActions) stay
''' locked.
''' </summary>
Public Class frmProfileSetup
    Inherits OkCancelDialog

    ''' <summary>
    ''' The order matches the items in cmbControlCriteria, so a combo index and an entry here stand
    ''' for the same criterion: index 1, "Error Band", is MANUAL. Both the constructor and
    ''' OK_Button_Click convert between the two through this array.
    ''' </summary>
    Private ReadOnly mCriteria() As ThermalProfiler.ControlCriteria_t = {ThermalProfiler.ControlCriteria_t.NONE, ThermalProfiler.ControlCriteria_t.MANUAL, ThermalProfiler.ControlCriteria_t.PID_AUTO_SFIV}

    ''' <summary>
    ''' Set only in the constructor; it decides whether the RTA settings are loaded into the
    ''' autosave settings and later written back on OK.
    ''' </summary>
    Private mIsQuickstart As Boolean
    Private flpSettings As FlowLayoutPanel
    Private flpControlCriteria As FlowLayoutPanel
    Private cmbControlCriteria As ComboBox
    Private nudErrorBand As NumericUpDown
    Private flpPowerOutputLimit As FlowLayoutPanel
    Private nudPowerOutputLimit As NumericUpDown
    Private flpOvenParameters As FlowLayoutPanel
    Private mOvenParameters As OvenParameters
    Private flpThermocouples As FlowLayoutPanel
    ''' <summary>
    ''' The box at position i stands for thermocouple i, so OK_Button_Click can rebuild
    ''' config.ActiveThermocouple from the list positions alone.
    ''' </summary>
    Private chkThermocouples As New List(Of CheckBox)
    Private flpControllerOptions As FlowLayoutPanel
    Private pnlThermocoupleResponse, pnlBlowerExhaustGate, pnlPidPowerMode, pnlAllowExhaustOnWhileHeating As Panel
    Private cmbThermocoupleResponse, cmbBlowerExhaustGate, cmbPidPowerMode As ComboBox
    Private nudAllowExhaustOnWhileHeatingLimit As NumericUpDown
    Private flpUnresponsiveThermocouple As FlowLayoutPanel
    Private chkUnresponsiveThermocoupleEndsProfile As CheckBox
    Private chkShowUnresponsiveThermocoupleWarnings As CheckBox
    Private flpProfileGauges As FlowLayoutPanel
    Private lstProfileGauges As ListBox
    Private nudGaugeCalculationFrequency As NumericUpDown
    Private flpXYSettings As FlowLayoutPanel
    Private chkLateralResolution As CheckBox
    Private lblOrientation As Label
    Private mAutosaveSettings As Global.SurfaceMeasurement.AutosaveSettings
    Private pnlAutosaveSettings As Panel

    ''' <summary>
    ''' Starts as an empty list, and the setter swaps Nothing for an empty list, so the Contains
    ''' calls in OnLoad never meet Nothing.
    ''' </summary>
    Private mAutomatedProfileActions As New List(Of AutomatedActionValue)
    ''' <summary>
    ''' Nothing means the caller never set a default, and OnLoad then falls back to the user's saved
    ''' choice.
    ''' </summary>
    Private mDefaultTopHeaterFeedbackThermocouple As InputProfileStep.FeedbackThermocoupleValue?
    Private mProfileGauges As ProfileGaugeList
    ''' <summary>
    ''' Only the control criteria and the XY settings start enabled or shown. Every other visibility
    ''' flag, and ProfileGaugesSupported, starts False, so the caller must switch on what its
    ''' station has.
    ''' </summary>
    Private mControlCriteriaEnabled As Boolean = True
    Private mXYSettingsVisible As Boolean = True
    Private mProfileGaugesSupported As Boolean
    Private mPowerOutputLimitControlsVisible, mOvenParametersVisible, mThermocoupleResponseVisible, mBlowerExhaustGateConfigurationVisible As Boolean
    Private mPidPowerModeVisible, mAllowExhaustOnWhileHeatingOptionVisible, mUnresponsiveThermocoupleBehaviorOptionVisible As Boolean

    Public Sub New(ByVal IsQuickstart As Boolean)
        mIsQuickstart = IsQuickstart
        Text = "Profile Setup"
        Dim config As UserConfiguration = UserConfiguration.Singleton
        Dim controller As ITemperatureController = DriverMgr.singleton.drv_temperature_controller

        flpSettings = New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Location = New Point(12, 12)}
        Controls.Add(flpSettings)

        flpControlCriteria = AddGroup("Control Criteria")
        cmbControlCriteria = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
        cmbControlCriteria.Items.AddRange(New Object() {"None", "Error Band", "PID Auto (SFIV)"})
        ' If the saved criterion is not in mCriteria, IndexOf returns -1 and Math.Max turns it
        ' into 0, so the combo shows "None" instead of having no selection.
        cmbControlCriteria.SelectedIndex = Math.Max(0, Array.IndexOf(mCriteria, config.ControlCriteria))
        nudErrorBand = New NumericUpDown With {.Minimum = 0, .Maximum = 350, .Width = 130,
            .Value = CDec(Math.Min(350, Math.Max(0, config.ErrorBand.val_as(units.temperature.celsius))))}
        ' The band only matters for the "Error Band" criterion at index 1. The line after this one
        ' sets the starting state, because the handler only runs when the selection changes.
        AddHandler cmbControlCriteria.SelectedIndexChanged, Sub() nudErrorBand.Enabled = (cmbControlCriteria.SelectedIndex = 1)
        nudErrorBand.Enabled = (cmbControlCriteria.SelectedIndex = 1)
        AddRow(flpControlCriteria, "Control Criteria", cmbControlCriteria)
        AddRow(flpControlCriteria, "Error Band (°C)", nudErrorBand)

        flpPowerOutputLimit = AddGroup("Power Output")
        nudPowerOutputLimit = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Width = 130, .Value = Math.Min(100, Math.Max(0, config.PowerOutputLimit))}
        AddRow(flpPowerOutputLimit, "Power Output Limit (%)", nudPowerOutputLimit)

        flpOvenParameters = AddGroup("Oven Parameters")
        mOvenParameters = New OvenParameters
        flpOvenParameters.Controls.Add(mOvenParameters.Control)

        flpThermocouples = AddGroup("Active Thermocouples")
        flpThermocouples.FlowDirection = FlowDirection.LeftToRight
        flpThermocouples.WrapContents = True
        flpThermocouples.MaximumSize = New Size(340, 0)
        ' One box is created for each user thermocouple, and its starting tick comes from whether
        ' its index is in config.ActiveThermocouple.
        For i As Integer = 0 To controller.tc_count_user - 1
            Dim chk As New CheckBox With {.Text = controller.tc_names(i), .Width = 105, .Checked = config.ActiveThermocouple.Contains(i)}
            chkThermocouples.Add(chk)
            flpThermocouples.Controls.Add(chk)
        Next

        flpControllerOptions = AddGroup("Controller Options")
        ' These rows are always built. OnLoad hides the ones the station lacks through the panels
        ' that AddRow returns.
        cmbThermocoupleResponse = EnumCombo(GetType(ThermocoupleResponseModeValue), config.ThermocoupleResponseMode)
        pnlThermocoupleResponse = AddRow(flpControllerOptions, "Thermocouple Response", cmbThermocoupleResponse)
        cmbBlowerExhaustGate = EnumCombo(GetType(BlowerExhaustGateBehaviorValue), config.BlowerExhaustGateConfiguration)
        AddHandler cmbBlowerExhaustGate.Format, AddressOf cmbBlowerExhaustGate_Format
        pnlBlowerExhaustGate = AddRow(flpControllerOptions, "Exhaust Gate", cmbBlowerExhaustGate)
        cmbPidPowerMode = EnumCombo(GetType(VelmeRel.Devices.AXP_PLC.PidPowerModeEnum), config.PidPowerMode)
        pnlPidPowerMode = AddRow(flpControllerOptions, "PID Power Mode", cmbPidPowerMode)
        nudAllowExhaustOnWhileHeatingLimit = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Width = 130, .Value = Math.Min(100, Math.Max(0, config.AllowExhaustOnWhileHeatingLimit))}
        pnlAllowExhaustOnWhileHeating = AddRow(flpControllerOptions, "Exhaust While Heating Below (%)", nudAllowExhaustOnWhileHeatingLimit)

        flpUnresponsiveThermocouple = AddGroup("Unresponsive Thermocouple")
        chkUnresponsiveThermocoupleEndsProfile = New CheckBox With {.Text = "Stop the profile at once (alarm)", .AutoSize = True}
        chkShowUnresponsiveThermocoupleWarnings = New CheckBox With {.Text = "Show the warning with its countdown", .AutoSize = True, .Checked = True}
        Dim alarmProperty As String = ITemperatureController.PropertyName.UnresponsiveThermocoupleIsAnAlarm.ToString
        ' The controller's global property is read only when it exists. Without it the box keeps
        ' its default of unchecked.
        If controller.global_properties.exists(alarmProperty) Then chkUnresponsiveThermocoupleEndsProfile.Checked = CBool(controller.global_properties(alarmProperty).val)
        flpUnresponsiveThermocouple.Controls.Add(chkUnresponsiveThermocoupleEndsProfile)
        flpUnresponsiveThermocouple.Controls.Add(chkShowUnresponsiveThermocoupleWarnings)

        flpProfileGauges = AddGroup("Profile Gauges")
        lstProfileGauges = New ListBox With {.Size = New Size(320, 80), .SelectionMode = SelectionMode.None}
        flpProfileGauges.Controls.Add(lstProfileGauges)
        ' The interval starts at 20 s. The caller can change it through
        ' ProfileGaugeCalculationFrequency, which clamps the value to the same 1 to 3600 range.
        nudGaugeCalculationFrequency = New NumericUpDown With {.Minimum = 1, .Maximum = 3600, .Value = 20, .Width = 130}
        AddRow(flpProfileGauges, "Calculate Every (s)", nudGaugeCalculationFrequency)

        flpXYSettings = AddGroup("XY Settings")
        ' Without a calibrated lateral resolution in the configuration, the box stays unticked and
        ' cannot be changed, so LateralResolutionSpecified stays False.
        chkLateralResolution = New CheckBox With {.Text = "Use the calibrated lateral resolution", .AutoSize = True,
            .Enabled = config.LateralResolution IsNot Nothing, .Checked = config.LateralResolution IsNot Nothing}
        lblOrientation = New Label With {.AutoSize = True}
        flpXYSettings.Controls.Add(chkLateralResolution)
        flpXYSettings.Controls.Add(lblOrientation)

        mAutosaveSettings = New Global.SurfaceMeasurement.AutosaveSettings
        ' The autosave mode follows the equipment type: DIC for Craig and Merlin, DFP for the
        ' three DFP-type stations, and the overload without a mode for everything else.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                mAutosaveSettings.Configure(Global.SurfaceMeasurement.AutosaveSettings.ModeValue.DIC, True)
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2
                mAutosaveSettings.Configure(Global.SurfaceMeasurement.AutosaveSettings.ModeValue.DFP, True)
            Case Else
                mAutosaveSettings.Configure(True)
        End Select
        ' Recent test ids, file name templates and output path templates go in as suggestions.
        ' Blank entries are dropped, and an empty list skips its import call entirely.
        mAutosaveSettings.ImportTestIds(config.RecentIdList(VelmeRel.Algorithms.AcquisitionInfo.UserMetadataProperty.TestId))
        Dim templates As List(Of String) = config.RecentProfileRunName.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToList
        If templates.Count > 0 Then mAutosaveSettings.ImportCustomFilenameTemplates(templates)
        templates = config.RecentProfileOutputPath.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToList
        If templates.Count > 0 Then mAutosaveSettings.ImportCustomOutputPathTemplates(templates)
        ' The RtaSettings object is built from the configuration's settings when there are some,
        ' and otherwise a default one is made. On OK it goes back into config the same way.
        If mIsQuickstart Then
            ' Quick start measures with the recipe tool's RTA settings, so they are set here too.
            mAutosaveSettings.RtaSettings = If(config.RtaSettings Is Nothing, New VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings, New VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings(config.RtaSettings))
        End If
    End Sub

    ''' <summary>
    ''' The flow panel is returned, and its Parent is the group box. OnLoad relies on that when it
    ''' shows, hides, disables or renames a whole group through flpX.Parent.
    ''' </summary>
    Private Function AddGroup(ByVal Title As String) As FlowLayoutPanel
        Dim grp As New GroupBox With {.Text = Title, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimumSize = New Size(350, 0)}
        Dim flp As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Location = New Point(6, 18)}
        grp.Controls.Add(flp)
        flpSettings.Controls.Add(grp)
        Return flp
    End Function

    ''' <summary>
    ''' The editor is right-aligned in a 330 px row. A 130 px box gets x = 330 - 130 = 200. The row
    ''' panel is returned so that a single row can be hidden.
    ''' </summary>
    Private Function AddRow(ByVal Flow As FlowLayoutPanel, ByVal Caption As String, ByVal Editor As Control) As Panel
        Dim row As New Panel With {.Size = New Size(330, 26)}
        row.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Location = New Point(0, 5)})
        Editor.Location = New Point(row.Width - Editor.Width, 1)
        row.Controls.Add(Editor)
        Flow.Controls.Add(row)
        Return row
    End Function

    ''' <summary>
    ''' The items are the enum values themselves, not text, so SelectedItem can be cast straight
    ''' back to the enum type on OK.
    ''' </summary>
    Private Shared Function EnumCombo(ByVal EnumType As Type, ByVal Value As Object) As ComboBox
        Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
        For Each v As Object In [Enum].GetValues(EnumType)
            cmb.Items.Add(v)
        Next
        ' Enum.ToObject turns the stored value into the enum type so that it matches an item. A
        ' value that matches no item leaves SelectedIndex at -1, and the next line then falls back
        ' to the first item. An empty enum leaves no selection.
        cmb.SelectedItem = [Enum].ToObject(EnumType, Value)
        If cmb.SelectedIndex < 0 AndAlso cmb.Items.Count > 0 Then cmb.SelectedIndex = 0
        Return cmb
    End Function

    ''' <summary>
    ''' Gives a caption for each of the four gate behaviours. Any other value keeps its default
    ''' text.
    ''' </summary>
    Private Sub cmbBlowerExhaustGate_Format(sender As Object, e As ListControlConvertEventArgs)
        Select Case CType(e.ListItem, BlowerExhaustGateBehaviorValue)
            Case BlowerExhaustGateBehaviorValue.CloseOnlyWhenExhaustCommanded
                e.Value = "Open only when B/E running"
            Case BlowerExhaustGateBehaviorValue.OpenAfterFirstExhaustCommand
                e.Value = "Leave open after first B/E command"
            Case BlowerExhaustGateBehaviorValue.OpenAfterFirstExhaustCommandIfUnresponsiveTcIsAnAlarm
                e.Value = "Leave open in 'Cooling Mode'"
            Case BlowerExhaustGateBehaviorValue.OpenImmediately
                e.Value = "Always open"
        End Select
    End Sub

#Region "Properties the caller sets"
    ''' <summary>The settings the profile sets itself; their controls are locked.</summary>
    Public Property AutomatedProfileActions As List(Of AutomatedActionValue)
        Get
            Return mAutomatedProfileActions
        End Get
        Set(value As List(Of AutomatedActionValue))
            ' Nothing is stored as an empty list, so the getter never returns Nothing.
            mAutomatedProfileActions = If(value, New List(Of AutomatedActionValue))
        End Set
    End Property

    ''' <summary>The top heater feedback thermocouple the profile starts with, shown instead of the user's last choice.</summary>
    Public WriteOnly Property DefaultTopHeaterFeedbackThermocouple As InputProfileStep.FeedbackThermocoupleValue
        Set(value As InputProfileStep.FeedbackThermocoupleValue)
            ' Kept as a nullable value so that OnLoad can tell "not given" apart from any real
            ' thermocouple value.
            mDefaultTopHeaterFeedbackThermocouple = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the ones below are read only in OnLoad, when the dialog is shown. Setting them
    ''' after the dialog is shown has no effect on its controls.
    ''' </summary>
    Public Property ControlCriteriaEnabled As Boolean
        Get
            Return mControlCriteriaEnabled
        End Get
        Set(value As Boolean)
            mControlCriteriaEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' When False, the power output group is hidden and OK does not write config.PowerOutputLimit
    ''' from this box.
    ''' </summary>
    Public Property PowerOutputLimitControlsVisible As Boolean
        Get
            Return mPowerOutputLimitControlsVisible
        End Get
        Set(value As Boolean)
            mPowerOutputLimitControlsVisible = value
        End Set
    End Property

    ''' <summary>
    ''' When False, the oven parameters group is hidden and OK_Button_Click writes none of its
    ''' values.
    ''' </summary>
    Public Property OvenParametersVisible As Boolean
        Get
            Return mOvenParametersVisible
        End Get
        Set(value As Boolean)
            mOvenParametersVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Hides or shows only the thermocouple response row. The Controller Options group itself is
    ''' shown if any of its four rows is shown.
    ''' </summary>
    Public Property ThermocoupleResponseVisible As Boolean
        Get
            Return mThermocoupleResponseVisible
        End Get
        Set(value As Boolean)
            mThermocoupleResponseVisible = value
        End Set
    End Property

    Public Property BlowerExhaustGateConfigurationVisible As Boolean
        Get
            Return mBlowerExhaustGateConfigurationVisible
        End Get
        Set(value As Boolean)
            mBlowerExhaustGateConfigurationVisible = value
        End Set
    End Property

    Public Property PidPowerModeVisible As Boolean
        Get
            Return mPidPowerModeVisible
        End Get
        Set(value As Boolean)
            mPidPowerModeVisible = value
        End Set
    End Property

    Public Property AllowExhaustOnWhileHeatingOptionVisible As Boolean
        Get
            Return mAllowExhaustOnWhileHeatingOptionVisible
        End Get
        Set(value As Boolean)
            mAllowExhaustOnWhileHeatingOptionVisible = value
        End Set
    End Property

    Public Property UnresponsiveThermocoupleBehaviorOptionVisible As Boolean
        Get
            Return mUnresponsiveThermocoupleBehaviorOptionVisible
        End Get
        Set(value As Boolean)
            mUnresponsiveThermocoupleBehaviorOptionVisible = value
        End Set
    End Property

    Public Property XYSettingsVisible As Boolean
        Get
            Return mXYSettingsVisible
        End Get
        Set(value As Boolean)
            mXYSettingsVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so the gauge list stays hidden unless the caller says the station
    ''' supports gauges.
    ''' </summary>
    Public Property ProfileGaugesSupported As Boolean
        Get
            Return mProfileGaugesSupported
        End Get
        Set(value As Boolean)
            mProfileGaugesSupported = value
        End Set
    End Property

    ''' <summary>The profile's gauges (a copy of the list given).</summary>
    Public Property ProfileGauges As ProfileGaugeList
        Get
            Return mProfileGauges
        End Get
        Set(value As ProfileGaugeList)
            ' Nothing is kept as Nothing, and OnLoad then shows the "no profile gauges" line.
            If value Is Nothing Then
                mProfileGauges = Nothing
                Exit Property
            End If
            ' A new list holds the given items, so later adds or removes on the caller's list do
            ' not change what this dialog shows.
            mProfileGauges = New ProfileGaugeList
            For Each g As ProfileGauge In value
                mProfileGauges.Add(g)
            Next
        End Set
    End Property

    Public Property ProfileGaugeCalculationFrequency As Integer
        Get
            Return CInt(nudGaugeCalculationFrequency.Value)
        End Get
        Set(value As Integer)
            ' Clamped into the box's range before assigning, because an out-of-range Value would
            ' throw. 0 becomes 1 and 5000 becomes 3600.
            nudGaugeCalculationFrequency.Value = Math.Min(Math.Max(value, 1), 3600)
        End Set
    End Property

    ''' <summary>The recipe's sample orientation, shown with the XY settings.</summary>
    Public Property CommonPin1Location As Object
    ''' <summary>
    ''' These orientation values are shown only through ToString in OnLoad, and Nothing shows as
    ''' "n/a".
    ''' </summary>
    Public Property CommonMeasuredSide As Object
    Public Property CommonInterfaceLocation As Object

    ''' <summary>
    ''' This is the same object the dialog edits. The caller reads the chosen autosave settings from
    ''' it after OK.
    ''' </summary>
    Public ReadOnly Property AutosaveSettings As Global.SurfaceMeasurement.AutosaveSettings
        Get
            Return mAutosaveSettings
        End Get
    End Property
#End Region

#Region "Choices the caller reads"
    Public ReadOnly Property LateralResolutionSpecified As Boolean
        Get
            ' All three conditions must hold: the XY group is shown, the box is ticked, and the
            ' configuration still holds a lateral resolution.
            Return mXYSettingsVisible AndAlso chkLateralResolution.Checked AndAlso UserConfiguration.Singleton.LateralResolution IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The starting tick comes from the controller's UnresponsiveThermocoupleIsAnAlarm property.
    ''' The answer is read here and is not written to config on OK.
    ''' </summary>
    Public ReadOnly Property UnresponsiveThermocoupleEndsProfile As Boolean
        Get
            Return chkUnresponsiveThermocoupleEndsProfile.Checked
        End Get
    End Property

    Public ReadOnly Property ShowUnresponsiveThermocoupleWarningDialogs As Boolean
        Get
            Return chkShowUnresponsiveThermocoupleWarnings.Checked
        End Get
    End Property

    ''' <summary>Why the PID power mode cannot be used, or empty.</summary>
    Public ReadOnly Property PidPowerModeDisabledReason As String
        Get
            ' An empty string means the mode can be used. OnLoad enables the PID power mode combo
            ' only in that case.
            If Not DriverMgr.singleton.drv_temperature_controller.PidPowerModeSupported Then Return "The temperature controller has no PID power modes."
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property AllowExhaustOnWhileHeatingLimit As Integer
        Get
            ' Always within 0 to 100, because the box's range keeps it there.
            Return CInt(nudAllowExhaustOnWhileHeatingLimit.Value)
        End Get
    End Property
#End Region

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim config As UserConfiguration = UserConfiguration.Singleton
        Dim perProfile As String = " (per profile)"

        ' The group is locked when the caller disabled it or the profile sets the error band
        ' itself. OK_Button_Click saves the criteria only while this group is enabled.
        flpControlCriteria.Parent.Enabled = mControlCriteriaEnabled AndAlso Not mAutomatedProfileActions.Contains(AutomatedActionValue.Setup_Error_Band)
        ' " (per profile)" is added to the group title to show why the settings are locked.
        If mAutomatedProfileActions.Contains(AutomatedActionValue.Setup_Error_Band) Then flpControlCriteria.Parent.Text &= perProfile
        flpPowerOutputLimit.Parent.Visible = mPowerOutputLimitControlsVisible
        ' When the profile sets the power limit, the box is locked and OK does not save it.
        nudPowerOutputLimit.Enabled = Not mAutomatedProfileActions.Contains(AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile)
        If Not nudPowerOutputLimit.Enabled Then flpPowerOutputLimit.Parent.Text &= perProfile

        flpOvenParameters.Parent.Visible = mOvenParametersVisible
        With mOvenParameters
            .TopHeaterEnabled = config.TopHeaterActive
            .TopHeaterEnabledUserConfigurable = Not mAutomatedProfileActions.Contains(AutomatedActionValue.Enable_Top_Heater_Per_Profile)
            ' If() on the nullable field picks the profile's default when one was given, and
            ' otherwise the user's saved thermocouple.
            .TopHeaterFeedbackThermocouple = If(mDefaultTopHeaterFeedbackThermocouple, config.TopHeaterFeedbackThermocouple)
            .TopHeaterSetpointOffset = config.TopHeaterSetpointOffset
            .TopHeaterSetpointOffsetUserConfigurable = Not mAutomatedProfileActions.Contains(AutomatedActionValue.Load_Top_Heater_Feedback_Thermocouple_Offset_Per_Profile)
            .BottomHeaterPowerOutputLimit = config.PowerOutputLimit
            ' The bottom heater limit shares config.PowerOutputLimit with the power output group,
            ' so it is locked by the same per-profile action.
            .BottomHeaterPowerOutputLimitUserConfigurable = Not mAutomatedProfileActions.Contains(AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile)
            .BottomHeaterInnerOuterCustomMaxPower = New frmThermalProfiler.BottomHeaterInnerOuterMaxPower(config.BottomInnerHeaterCustomMaxPower, config.BottomOuterHeaterCustomMaxPower)
            .OvenPerformance = config.OvenPerformance
            .OvenPerformanceUserConfigurable = Not mAutomatedProfileActions.Contains(AutomatedActionValue.Override_Oven_Balance_Per_Profile)
        End With

        pnlThermocoupleResponse.Visible = mThermocoupleResponseVisible
        pnlBlowerExhaustGate.Visible = mBlowerExhaustGateConfigurationVisible
        pnlPidPowerMode.Visible = mPidPowerModeVisible
        cmbPidPowerMode.Enabled = String.IsNullOrEmpty(PidPowerModeDisabledReason)
        pnlAllowExhaustOnWhileHeating.Visible = mAllowExhaustOnWhileHeatingOptionVisible
        ' The Controller Options group is shown only if at least one of its rows is shown, so it
        ' never appears as an empty frame.
        flpControllerOptions.Parent.Visible = mThermocoupleResponseVisible OrElse mBlowerExhaustGateConfigurationVisible OrElse mPidPowerModeVisible OrElse mAllowExhaustOnWhileHeatingOptionVisible
        flpUnresponsiveThermocouple.Parent.Visible = mUnresponsiveThermocoupleBehaviorOptionVisible

        flpProfileGauges.Parent.Visible = mProfileGaugesSupported
        ' The list is rebuilt from mProfileGauges. Each line reads "TC" plus the thermocouple, the
        ' gauge name run through FromCamelCase, and the gauge's own name in quotes when it has
        ' one.
        lstProfileGauges.Items.Clear()
        If mProfileGauges IsNot Nothing Then
            For Each g As ProfileGauge In mProfileGauges
                lstProfileGauges.Items.Add("TC" & g.Thermocouple & "  " & g.Gauge_Name.FromCamelCase & If(String.IsNullOrWhiteSpace(g.Name), "", "  '" & g.Name & "'"))
            Next
        End If
        ' A single placeholder line keeps the list from looking empty when there are no gauges or
        ' the list is Nothing.
        If lstProfileGauges.Items.Count = 0 Then lstProfileGauges.Items.Add("The profile has no profile gauges.")

        flpXYSettings.Parent.Visible = mXYSettingsVisible
        ' The three orientation values use If(x, "n/a"), so a missing value prints "n/a" instead
        ' of throwing on ToString.
        lblOrientation.Text = "Pin 1: " & If(CommonPin1Location, "n/a").ToString & "   Measured Side: " & If(CommonMeasuredSide, "n/a").ToString &
            vbLf & "Interface: " & If(CommonInterfaceLocation, "n/a").ToString

        ' The autosave panel is built at load time, after the caller has had the chance to
        ' configure mAutosaveSettings. It becomes the right-hand column, next to flpSettings.
        pnlAutosaveSettings = mAutosaveSettings.Panel(Global.SurfaceMeasurement.AutosaveSettings.LayoutValue.GroupboxOnPanel)
        Controls.Add(pnlAutosaveSettings)
        ' Each group is as tall as its settings (an auto-sized group box leaves a margin under them).
        For Each grp As Control In flpSettings.Controls
            Dim flp As Control = grp.Controls(0)
            flp.PerformLayout()
            grp.AutoSize = False
            grp.Size = New Size(Math.Max(350, flp.Right + 6), flp.Bottom + 6)
        Next
        ' flpSettings must lay out again after its groups change size, so that its Right and
        ' Bottom are current before the autosave panel is placed and the client size is set.
        flpSettings.PerformLayout()
        pnlAutosaveSettings.Location = New Point(flpSettings.Right + 12, 12)
        ' The width ends 12 px past the autosave panel. The height is the taller of the two
        ' columns, plus the base dialog's TableLayoutPanel1 and 24 px.
        ClientSize = New Size(pnlAutosaveSettings.Right + 12, Math.Max(flpSettings.Bottom, pnlAutosaveSettings.Bottom) + TableLayoutPanel1.Height + 24)
        ' The base OnLoad runs only after all sizes are final.
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Nothing is written until every check passes. Each Exit Sub leaves the dialog open with the
    ''' configuration unchanged.
    ''' </summary>
    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            mAutosaveSettings.Validate()
        Catch ex As Global.SurfaceMeasurement.AutosaveSettings.PossibleToOverwriteExistingOutputFileException
            If MessageBox.Show(ex.Message & vbLf & vbLf & "Continue anyway?", "Profile Setup", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Profile Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' At least one thermocouple must stay active. The check is skipped when the controller has
        ' no user thermocouples.
        If chkThermocouples.Count > 0 AndAlso Not chkThermocouples.Any(Function(c) c.Checked) Then
            MessageBox.Show("At least one thermocouple must be active.", "Profile Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim config As UserConfiguration = UserConfiguration.Singleton
        If flpControlCriteria.Parent.Enabled Then
            ' The combo index goes back through mCriteria, the reverse of the lookup in the
            ' constructor. The band is stored in °C whatever the criterion is.
            config.ControlCriteria = mCriteria(cmbControlCriteria.SelectedIndex)
            config.ErrorBand = New Single_w_temperature(CSng(nudErrorBand.Value), units.temperature.celsius)
        End If
        ' The box's value is written first. If the oven parameters also allow the bottom heater
        ' limit, their later write to the same setting is the one that stays.
        If mPowerOutputLimitControlsVisible AndAlso nudPowerOutputLimit.Enabled Then config.PowerOutputLimit = CInt(nudPowerOutputLimit.Value)
        If mOvenParametersVisible Then
            With mOvenParameters
                If .TopHeaterEnabledUserConfigurable Then config.TopHeaterActive = .TopHeaterEnabled
                ' The feedback thermocouple is saved whenever the oven group is shown. No
                ' per-profile lock applies to it.
                config.TopHeaterFeedbackThermocouple = .TopHeaterFeedbackThermocouple
                If .TopHeaterSetpointOffsetUserConfigurable Then config.TopHeaterSetpointOffset = .TopHeaterSetpointOffset
                If .BottomHeaterPowerOutputLimitUserConfigurable Then config.PowerOutputLimit = .BottomHeaterPowerOutputLimit
                If .OvenPerformanceUserConfigurable Then
                    config.OvenPerformance = .OvenPerformance
                    ' The inner and outer maximum powers are saved only for the Custom oven
                    ' performance, so other modes leave the stored custom values untouched.
                    If .OvenPerformance = frmThermalProfiler.AXP2OvenPerformanceValue.Custom Then
                        config.BottomInnerHeaterCustomMaxPower = .BottomHeaterInnerOuterCustomMaxPower.Inner
                        config.BottomOuterHeaterCustomMaxPower = .BottomHeaterInnerOuterCustomMaxPower.Outer
                    End If
                End If
            End With
        End If
        ' The list is cleared and refilled from the ticked boxes by index. Ticking thermocouples 0
        ' and 2 of three stores {0, 2}.
        config.ActiveThermocouple.Clear()
        For i As Integer = 0 To chkThermocouples.Count - 1
            If chkThermocouples(i).Checked Then config.ActiveThermocouple.Add(i)
        Next
        If mThermocoupleResponseVisible Then config.ThermocoupleResponseMode = CType(cmbThermocoupleResponse.SelectedItem, ThermocoupleResponseModeValue)
        If mBlowerExhaustGateConfigurationVisible Then config.BlowerExhaustGateConfiguration = CType(cmbBlowerExhaustGate.SelectedItem, BlowerExhaustGateBehaviorValue)
        ' The mode is skipped when the controller has no PID power modes, because the combo was
        ' disabled in OnLoad.
        If mPidPowerModeVisible AndAlso cmbPidPowerMode.Enabled Then config.PidPowerMode = CType(cmbPidPowerMode.SelectedItem, VelmeRel.Devices.AXP_PLC.PidPowerModeEnum)
        If mAllowExhaustOnWhileHeatingOptionVisible Then config.AllowExhaustOnWhileHeatingLimit = AllowExhaustOnWhileHeatingLimit
        If mIsQuickstart Then config.RtaSettings = New VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings(mAutosaveSettings.RtaSettings)
        ' The templates just used are moved to the front of the recent lists, which the
        ' constructor loads as suggestions next time.
        AddRecent(config.RecentProfileRunName, mAutosaveSettings.FilenameTemplate)
        AddRecent(config.RecentProfileOutputPath, mAutosaveSettings.OutputPathTemplate)
        ' The base OK handling runs only after validation passed and the configuration was
        ' updated.
        MyBase.OK_Button_Click(sender, e)
    End Sub

    ''' <summary>Puts Value first in List, at most once and keeping 8 entries, as the settings file holds.</summary>
    Private Shared Sub AddRecent(ByVal List As List(Of String), ByVal Value As String)
        ' Matching ignores case, so "Run_A" replaces an earlier "run_a". With 8 entries and a new
        ' value, the list grows to 9 and the last entry is dropped. A value already in the list is
        ' just moved to the front, so the count stays the same.
        List.RemoveAll(Function(x) String.Equals(x, Value, StringComparison.OrdinalIgnoreCase))
        List.Insert(0, Value)
        If List.Count > 8 Then List.RemoveRange(8, List.Count - 8)
    End Sub

    ''' <summary>
    ''' The oven parameters and autosave helpers are created by this form and disposed along with
    ''' it.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            mOvenParameters.Dispose()
            mAutosaveSettings.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
