Option Explicit On
Option Strict On

''' <summary>
''' Button panel of the ISM machine: the two lights, the grating positions, the chuck pins and the
''' vacuum. Every button only raises its event; the host drives the PLC and the stage and reports
''' the machine state back through the properties and SetPinState / SetVacuumState, which change
''' the buttons without raising events.
''' </summary>
Public Class IsmMachineControls
#Region " Private Members "
    Private mPanel As Panel
    Private chkExternalLight As CheckBox
    Private chkInternalLight As CheckBox
    Private btnGratingLoadUnload As Button
    Private btnGratingMeasurement1 As Button
    Private btnGratingMeasurement2 As Button
    Private btnExtendPins As Button
    Private btnRetractPins As Button
    Private chkVacuum As CheckBox
    ''' <summary>
    ''' Set while the host changes a button, so the change is not raised back as a command.
    ''' </summary>
    Private mUpdating As Boolean
#End Region

#Region " Events "
    Public Event ConfigureExternalLight(ByVal sender As Object, ByVal State As Boolean)
    Public Event ConfigureInternalLight(ByVal sender As Object, ByVal State As Boolean)
    Public Event SetGratingToLoadUnload(ByVal sender As Object)
    Public Event SetGratingToMeasurementPosition1(ByVal sender As Object)
    Public Event SetGratingToMeasurementPosition2(ByVal sender As Object)
    Public Event ExtendPins(ByVal sender As Object)
    Public Event RetractPins(ByVal sender As Object)
    Public Event Vacuum(ByVal sender As Object, ByVal State As Boolean)
#End Region

#Region " Initialization "
    Public Sub New()
        mPanel = New Panel()
        mPanel.Width = 190
        mPanel.BackColor = Color.LightGray
        ' Y is the running top edge. Each NewButton or NewToggle places one 28-pixel control there
        ' and moves Y 34 pixels down, so eight controls starting at 8 leave Y at 280 and the panel
        ' 288 high.
        Dim Y As Integer = 8
        chkExternalLight = NewToggle("External Light", Y)
        chkInternalLight = NewToggle("Internal Light", Y)
        btnGratingLoadUnload = NewButton("Grating to Load/Unload", Y)
        btnGratingMeasurement1 = NewButton("Grating to Measurement 1", Y)
        btnGratingMeasurement2 = NewButton("Grating to Measurement 2", Y)
        btnExtendPins = NewButton("Extend Pins", Y)
        btnRetractPins = NewButton("Retract Pins", Y)
        chkVacuum = NewToggle("Vacuum", Y)
        mPanel.Height = Y + 8
        ' Each toggle recolours itself on every change but raises its event only when Toggled
        ' reports a user change, so the host's SetChecked calls never come back to it as commands;
        ' the push buttons raise their events on every click.
        AddHandler chkExternalLight.CheckedChanged, Sub(s, e) If Toggled(chkExternalLight) Then RaiseEvent ConfigureExternalLight(Me, chkExternalLight.Checked)
        AddHandler chkInternalLight.CheckedChanged, Sub(s, e) If Toggled(chkInternalLight) Then RaiseEvent ConfigureInternalLight(Me, chkInternalLight.Checked)
        AddHandler btnGratingLoadUnload.Click, Sub(s, e) RaiseEvent SetGratingToLoadUnload(Me)
        AddHandler btnGratingMeasurement1.Click, Sub(s, e) RaiseEvent SetGratingToMeasurementPosition1(Me)
        AddHandler btnGratingMeasurement2.Click, Sub(s, e) RaiseEvent SetGratingToMeasurementPosition2(Me)
        AddHandler btnExtendPins.Click, Sub(s, e) RaiseEvent ExtendPins(Me)
        AddHandler btnRetractPins.Click, Sub(s, e) RaiseEvent RetractPins(Me)
        AddHandler chkVacuum.CheckedChanged, Sub(s, e) If Toggled(chkVacuum) Then RaiseEvent Vacuum(Me, chkVacuum.Checked)
    End Sub

    ''' <summary>
    ''' Y is ByRef so that the constructor's cursor advances past each added control, 6 pixels below
    ''' its bottom.
    ''' </summary>
    Private Function NewButton(ByVal Text As String, ByRef Y As Integer) As Button
        Dim b As New Button With {.Text = Text, .Size = New Size(170, 28), .Location = New Point(10, Y)}
        mPanel.Controls.Add(b)
        Y = b.Bottom + 6
        Return b
    End Function

    Private Function NewToggle(ByVal Text As String, ByRef Y As Integer) As CheckBox
        ' Button appearance draws the check box as a push button that stays pressed while Checked,
        ' which is how the light and vacuum toggles show their on state.
        Dim c As New CheckBox With {.Text = Text, .Appearance = Appearance.Button, .TextAlign = ContentAlignment.MiddleCenter,
                                    .Size = New Size(170, 28), .Location = New Point(10, Y)}
        mPanel.Controls.Add(c)
        Y = c.Bottom + 6
        Return c
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' The host places this panel on its own form; the class never parents it anywhere itself.
    ''' </summary>
    Public ReadOnly Property Control() As Panel
        Get
            Return mPanel
        End Get
    End Property

    ''' <summary>
    ''' Setting this changes the toggle without raising ConfigureExternalLight, so the host can
    ''' mirror the light's real state.
    ''' </summary>
    Public Property ExternalLight() As Boolean
        Get
            Return chkExternalLight.Checked
        End Get
        Set(ByVal value As Boolean)
            SetChecked(chkExternalLight, value)
        End Set
    End Property

    Public Property InternalLight() As Boolean
        Get
            Return chkInternalLight.Checked
        End Get
        Set(ByVal value As Boolean)
            SetChecked(chkInternalLight, value)
        End Set
    End Property

    ''' <summary>
    ''' One flag covers all three grating buttons; the getter reads only the load/unload button,
    ''' which matches the others because this setter is their only shared path.
    ''' </summary>
    Public Property GratingMovementButtonsEnabled() As Boolean
        Get
            Return btnGratingLoadUnload.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnGratingLoadUnload.Enabled = value
            btnGratingMeasurement1.Enabled = value
            btnGratingMeasurement2.Enabled = value
        End Set
    End Property

    Public Property ExtendRetractChuckPinsEnabled() As Boolean
        Get
            Return btnExtendPins.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnExtendPins.Enabled = value
            btnRetractPins.Enabled = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Marks the button of the pins' present state.
    ''' </summary>
    Public Sub SetPinState(ByVal State As IsmPlc.PinStateValue)
        ' Only an Extended or Retracted state turns a button green; any other value leaves both
        ' buttons in the system colour.
        btnExtendPins.BackColor = If(State = IsmPlc.PinStateValue.Extended, Color.LightGreen, SystemColors.Control)
        btnRetractPins.BackColor = If(State = IsmPlc.PinStateValue.Retracted, Color.LightGreen, SystemColors.Control)
    End Sub

    Public Sub SetVacuumState(ByVal State As Boolean)
        SetChecked(chkVacuum, State)
    End Sub

    Private Sub SetChecked(ByVal Box As CheckBox, ByVal State As Boolean)
        ' The flag must be set before Checked changes, because CheckedChanged runs synchronously
        ' inside that assignment and Toggled reads the flag there; Finally clears it even if a
        ' handler throws, so later user clicks still raise events.
        mUpdating = True
        Try
            Box.Checked = State
            ' The colour is set here too because assigning an unchanged Checked value raises no
            ' CheckedChanged, so Toggled would not run to recolour.
            Box.BackColor = If(State, Color.LightGreen, SystemColors.Control)
        Finally
            mUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Colours a toggle after its change; True when the user, not the host, made the change.
    ''' </summary>
    Private Function Toggled(ByVal Box As CheckBox) As Boolean
        ' The colour follows Checked for both host and user changes, so the button always shows
        ' its present state.
        Box.BackColor = If(Box.Checked, Color.LightGreen, SystemColors.Control)
        Return Not mUpdating
    End Function
#End Region

End Class
