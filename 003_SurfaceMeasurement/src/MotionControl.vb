' Builds a self-contained WinForms panel for driving one motion axis, chosen at construction as
' the fringe-motion driver, the part-motion driver or the single-axis Misumi stage. Every jog,
' reset and move goes through a Select on that source. Jog buttons start motion on mouse down and
' stop it on mouse up, and the Move button runs a relative, absolute or required-measurement move
' between AutoMoveStart and AutoMoveEnd. Readings reach the three-row grid through UpdateLabel and
' UpdateAbsolutePosition, each run on the UI thread: a 250 ms timer drives them for the drivers
' and the stage's PositionChanged event drives them for Misumi. The panel starts disabled and is
' turned on by engine state and failure events or the Enabled setter, while CheckIfHomed decides
' whether absolute moves and the absolute row are available.
Imports VelmeRel.Utility
Imports VelmeRel.MotionSystems
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Engine
Imports VelmeRel.Controls

Public Class MotionControl
  ''' <summary>
  ''' Raised only by the MeasurementPosition setter, on every set including Nothing, so the host can
  ''' relayout after the required-position row changes.
  ''' </summary>
  Public Event PanelResized(ByVal sender As Object)
  ''' <summary>
  ''' AutoMoveStart and AutoMoveEnd bracket each Move click that gets past the zero-distance check.
  ''' AutoMoveEnd is raised from a Finally block, so it follows AutoMoveStart even when the move
  ''' throws.
  ''' </summary>
  Public Event AutoMoveStart(ByVal sender As Object)
  Public Event AutoMoveEnd(ByVal sender As Object)

  Private mPanel As System.Windows.Forms.Panel
  Private lblMoveSpeed As System.Windows.Forms.Label
  Private cmbMoveSpeed As System.Windows.Forms.ComboBox
  Private btnJogNear As System.Windows.Forms.Button
  Private btnJogFar As System.Windows.Forms.Button
  Private dgvPosition As AdvancedDataGridView
  Private btnResetToZero As System.Windows.Forms.Button
  Private rbtMoveRelative As System.Windows.Forms.RadioButton
  Private nudMoveRelative As System.Windows.Forms.NumericUpDown
  Private rbtMoveToAbsolute As System.Windows.Forms.RadioButton
  Private nudMoveToAbsolute As System.Windows.Forms.NumericUpDown
  Private rbtMoveToRequiredMeasurementPosition As System.Windows.Forms.RadioButton
  Private btnMove As System.Windows.Forms.Button

  ''' <summary>
  ''' Stage position captured by Reset Rel Pos To Zero for the Misumi source. It stays Nothing until
  ''' the first reset, and until then relative equals absolute.
  ''' </summary>
  Private mMisumiAbsoluteOffset As Single_w_length
  ''' <summary>
  ''' Upper jog bound for the Misumi source, read once from the controller's TopLimit parameter in
  ''' the constructor. Jogging far is refused at or above it.
  ''' </summary>
  Private MisumiMaxAbsolutePosition As Single
  ''' <summary>
  ''' True only while a Misumi jog started by a mouse-down is running, so a mouse-up stops only a
  ''' jog this control began.
  ''' </summary>
  Private MisumiJogging As Boolean

  Private mAbsolutePositionAvailable As Boolean

  Public Enum PositionModeValue As Integer
    Absolute = &H0
    Relative = &H1
  End Enum

  Public Enum ControlSourceValue As Integer
    FringeMotion = &H0
    PartMotion = &H1
    Misumi = &H2
  End Enum

  ''' <summary>
  ''' Each value doubles as the driver jog and move speed in mils: Fast is 160, Medium 30 and Slow
  ''' 5. The Misumi source maps them through MisumiJogSpeed instead. The combo box holds the names,
  ''' which Enum.Parse turns back into these values.
  ''' </summary>
  Public Enum MoveSpeedValue As Integer
    Fast = &HA0
    Slow = &H5
    Medium = &H1E
  End Enum

  ''' <summary>
  ''' When False, the constructor swaps the two jog buttons so that Jog Near sits above Jog Far.
  ''' </summary>
  Private mFarAboveNear As Boolean
  Private mHideOnClose As Boolean

  Private mControlSource As ControlSourceValue
  ''' <summary>
  ''' Created only for the driver sources and Nothing for Misumi, which is why the Enabled setter
  ''' and the engine handlers test it before use.
  ''' </summary>
  Private WithEvents mTimer As System.Windows.Forms.Timer
  Private mPositionUpdateInterval As Single_w_time

  ''' <summary>
  ''' Display unit for the driver sources, mils by default. For Misumi it is fixed at millimetres
  ''' and the PositionUnit setter throws.
  ''' </summary>
  Private mPositionUnit As units.length
  ''' <summary>
  ''' Digits after the decimal point in the driver rows. It starts at 0, so positions show as whole
  ''' numbers until it is set.
  ''' </summary>
  Private mPositionDecimalPlaces As Integer
  ''' <summary>
  ''' Required measurement position. Nothing means no target: the row shows n/a, the matching radio
  ''' button is disabled and the absolute value stays black.
  ''' </summary>
  Private mMeasurementPosition As Single_w_length

  Private mHomed As Boolean

  ''' <summary>
  ''' Last absolute reading that UpdateAbsolutePosition accepted, kept so that repeated identical
  ''' readings are skipped.
  ''' </summary>
  Private mPreviousAbsolutePosition As Single_w_length

  Private lblMovingIndicator As AlwaysEnabledLabel
  Public ReadOnly Property MovingIndicator() As AlwaysEnabledLabel
    Get
      Return lblMovingIndicator
    End Get
  End Property

  ''' <summary>
  ''' Builds the controls top to bottom, placing each one from the Bottom of the one above, then
  ''' wires the chosen control source. Horizontal centring uses panel width / 2 minus control width
  ''' / 2, a Double rounded on conversion: for the 93-pixel jog button, 95 - 46.5 = 48.5 rounds to
  ''' 48. The panel height is fitted to the Move button only after all layout is done.
  ''' </summary>
  Public Sub New(ByVal FarAboveNear As Boolean, ByVal ControlSource As ControlSourceValue)
    mPanel = New Panel
    mPanel.Size = New Size(190, 300)

    ' Created and styled here but never added to mPanel, so it appears only where a caller places
    ' it through MovingIndicator.
    lblMovingIndicator = New AlwaysEnabledLabel
    lblMovingIndicator.Font = New Font(lblMovingIndicator.Font.FontFamily, 36)
    lblMovingIndicator.AutoSize = True
    lblMovingIndicator.Padding = New Padding(0, 0, 0, 12)
    lblMovingIndicator.Text = "Moving..."

    lblMoveSpeed = New Label
    lblMoveSpeed.AutoSize = True
    lblMoveSpeed.Text = "Speed"
    mPanel.Controls.Add(lblMoveSpeed)
    lblMoveSpeed.Location = New Point(mPanel.Width / 2I - (lblMoveSpeed.Width / 2I), 11)

    cmbMoveSpeed = New ComboBox()
    cmbMoveSpeed.DropDownStyle = ComboBoxStyle.DropDownList
    cmbMoveSpeed.Width = 70
    cmbMoveSpeed.Items.Add(MoveSpeedValue.Fast.ToString)
    cmbMoveSpeed.Items.Add(MoveSpeedValue.Medium.ToString)
    cmbMoveSpeed.Items.Add(MoveSpeedValue.Slow.ToString)
    ' Medium is the starting speed. For Misumi the constructor also writes the matching controller
    ' speed further down.
    cmbMoveSpeed.SelectedItem = MoveSpeedValue.Medium.ToString
    cmbMoveSpeed.TabIndex = 0
    mPanel.Controls.Add(cmbMoveSpeed)
    cmbMoveSpeed.Location = New Point(mPanel.Width / 2I - (cmbMoveSpeed.Width / 2I), cmbMoveSpeed.Bottom + 5)

    btnJogFar = New System.Windows.Forms.Button
    ' Jogging runs from MouseDown to MouseUp rather than on Click, so the axis moves only while
    ' the button is held.
    AddHandler btnJogFar.MouseDown, AddressOf btnJogFar_MouseDown
    AddHandler btnJogFar.MouseUp, AddressOf btnJogFar_MouseUp
    mPanel.Controls.Add(btnJogFar)
    btnJogFar.Size = New Size(93, 36)
    btnJogFar.Location = New Point(mPanel.Width / 2I - (btnJogFar.Width / 2I), cmbMoveSpeed.Bottom + 8)
    btnJogFar.TabIndex = 1
    btnJogFar.Text = "Jog Far"

    btnJogNear = New System.Windows.Forms.Button
    AddHandler btnJogNear.MouseDown, AddressOf btnJogNear_MouseDown
    AddHandler btnJogNear.MouseUp, AddressOf btnJogNear_MouseUp
    btnJogNear.Size = New Size(93, 35)
    btnJogNear.Location = New Point(mPanel.Width / 2I - (btnJogNear.Width / 2I), btnJogFar.Bottom + 8)
    btnJogNear.TabIndex = 2
    btnJogNear.Text = "Jog Near"
    mPanel.Controls.Add(btnJogNear)

    dgvPosition = New AdvancedDataGridView(False)
    dgvPosition.Location = New Point(10, 10)
    dgvPosition.Width = 145
    dgvPosition.SelectionPrevention = AdvancedDataGridView.SelectionPreventionValue.PreventEntireSelection
    dgvPosition.ReadOnly = True
    dgvPosition.AlternatingRowsDefaultCellStyle.BackColor = Color.LightBlue
    dgvPosition.Columns.Add("colName", "Name")
    dgvPosition.Columns("colName").Width = 118
    dgvPosition.Columns("colName").HeaderText = String.Empty
    dgvPosition.Columns("colName").ReadOnly = True
    dgvPosition.Columns("colName").ValueType = GetType(System.String)
    dgvPosition.Columns("colName").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    dgvPosition.Columns("colName").SortMode = DataGridViewColumnSortMode.NotSortable
    dgvPosition.Columns.Add("colPosition", "Position")
    dgvPosition.Columns("colPosition").Width = 56
    dgvPosition.Columns("colPosition").ReadOnly = True
    dgvPosition.Columns("colPosition").HeaderText = "mm"
    dgvPosition.Columns("colPosition").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
    dgvPosition.Columns("colPosition").SortMode = DataGridViewColumnSortMode.NotSortable
    dgvPosition.AllowUserToAddRows = False
    dgvPosition.AllowUserToDeleteRows = False
    dgvPosition.AllowUserToResizeColumns = False
    dgvPosition.AllowUserToResizeRows = False
    dgvPosition.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    dgvPosition.RowHeadersVisible = False
    ' The width is the sum of the visible column widths plus 3: 118 + 56 + 3 = 177.
    ' (Summed here: Mono's GetColumnsWidth returns 0.)
    dgvPosition.Width = dgvPosition.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Sum(Function(c) c.Width) + 3
    ' The rows are fixed: 0 is absolute, 1 is relative and 2 is the required measurement position.
    ' The update methods address them by these indices.
    dgvPosition.Rows.Add(New DataGridViewRow)
    dgvPosition.Rows(0).Cells("colName").Value = "Absolute Position"
    dgvPosition.Rows(0).Cells("colPosition").Value = "n/a"
    dgvPosition.Rows.Add(New DataGridViewRow)
    dgvPosition.Rows(1).Cells("colName").Value = "Relative Position"
    dgvPosition.Rows(1).Cells("colPosition").Value = "n/a"
    dgvPosition.Rows.Add(New DataGridViewRow)
    dgvPosition.Rows(2).Cells("colName").Value = "Req Meas Position"
    dgvPosition.Rows(2).Cells("colPosition").Value = "n/a"
    ' Sizes the grid to hold exactly the header, the three rows and 2 extra pixels.
    dgvPosition.Height = dgvPosition.ColumnHeadersHeight + dgvPosition.RowTemplate.Height * dgvPosition.RowCount + 2
    dgvPosition.Location = New Point(mPanel.Width / 2I - dgvPosition.Width / 2I, btnJogNear.Bottom + 8)
    mPanel.Controls.Add(dgvPosition)

    btnResetToZero = New Button()
    AddHandler btnResetToZero.Click, AddressOf btnResetToZero_Click
    btnResetToZero.Width = dgvPosition.Width
    btnResetToZero.Location = New Point(mPanel.Width / 2I - btnResetToZero.Width / 2I, dgvPosition.Bottom + 8)
    btnResetToZero.Text = "Reset Rel Pos To Zero"
    mPanel.Controls.Add(btnResetToZero)

    rbtMoveRelative = New RadioButton()
    AddHandler rbtMoveRelative.Click, AddressOf rbtMoveRelative_Click
    rbtMoveRelative.Text = "Move Relative"
    rbtMoveRelative.Width = 112
    rbtMoveRelative.Location = New Point(10, btnResetToZero.Bottom + 10)
    ' Relative mode is the starting choice because the other two radio buttons start disabled
    ' until homing or a measurement position enables them.
    rbtMoveRelative.Checked = True
    mPanel.Controls.Add(rbtMoveRelative)

    nudMoveRelative = New NumericUpDown()
    nudMoveRelative.Width = 60
    nudMoveRelative.Location = New Point(rbtMoveRelative.Right, rbtMoveRelative.Top + 3)
    mPanel.Controls.Add(nudMoveRelative)

    rbtMoveToAbsolute = New RadioButton()
    AddHandler rbtMoveToAbsolute.Click, AddressOf rbtMoveToAbsolute_Click
    rbtMoveToAbsolute.Enabled = False
    rbtMoveToAbsolute.Text = "Move To Absolute"
    rbtMoveToAbsolute.Width = rbtMoveRelative.Width
    rbtMoveToAbsolute.Location = New Point(rbtMoveRelative.Left, rbtMoveRelative.Bottom + 10)
    mPanel.Controls.Add(rbtMoveToAbsolute)

    nudMoveToAbsolute = New NumericUpDown()
    nudMoveToAbsolute.Enabled = False
    nudMoveToAbsolute.Width = nudMoveRelative.Width
    nudMoveToAbsolute.Location = New Point(rbtMoveToAbsolute.Right, rbtMoveToAbsolute.Top + 3)
    mPanel.Controls.Add(nudMoveToAbsolute)

    rbtMoveToRequiredMeasurementPosition = New RadioButton()
    AddHandler rbtMoveToRequiredMeasurementPosition.Click, AddressOf rbtMoveToRequiredMeasurementPosition_Click
    rbtMoveToRequiredMeasurementPosition.Enabled = False
    rbtMoveToRequiredMeasurementPosition.Text = "Move To Req Meas Position"
    rbtMoveToRequiredMeasurementPosition.AutoSize = True
    rbtMoveToRequiredMeasurementPosition.Location = New Point(rbtMoveToAbsolute.Left, nudMoveToAbsolute.Bottom + 10)
    mPanel.Controls.Add(rbtMoveToRequiredMeasurementPosition)

    btnMove = New Button()
    AddHandler btnMove.Click, AddressOf btnMove_Click
    btnMove.AutoSize = True
    btnMove.Text = "Move"
    mPanel.Controls.Add(btnMove)
    btnMove.Location = New Point(mPanel.Width / 2I - btnMove.Width / 2I, rbtMoveToRequiredMeasurementPosition.Bottom + 12)

    mControlSource = ControlSource
    ' The Misumi branch reads the top limit, pushes the Medium speed to the controller and
    ' subscribes to stage position changes. It shows the current position in both the absolute and
    ' relative rows, since no offset exists yet. It also fixes travel at 50 mm, so the lead-screw
    ' lookup below is skipped.
    If mControlSource = ControlSourceValue.Misumi Then
      MisumiMaxAbsolutePosition = Globals.Singleton.SingleAxisMisumi.MisumiC1.Parameter(MisumiC1.ParameterNumberValue.TopLimit)
      Globals.Singleton.SingleAxisMisumi.MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed) = MisumiJogSpeed(MoveSpeedValue.Medium)
      AddHandler Globals.Singleton.SingleAxisMisumi.PositionChanged, AddressOf SingleAxisMisumi_PositionChanged
      dgvPosition.Columns("colPosition").HeaderText = "mm"
      mPositionUnit = units.length.millimeter
      dgvPosition.Rows(0).Cells("colPosition").Value = Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition.ToString("F2")
      dgvPosition.Rows(1).Cells("colPosition").Value = dgvPosition.Rows(0).Cells("colPosition").Value
      ' Only the Misumi source reacts to a speed change at once, because its speed is a controller
      ' parameter. The drivers receive the speed with each jog or move call.
      AddHandler cmbMoveSpeed.SelectionChangeCommitted, AddressOf cmbMoveSpeed_SelectionChangeCommitted
      mMaxTravel = New Single_w_length(50.0!, units.length.millimeter)
      CheckIfHomed()
    Else
      ' The driver sources raise no position event, so a 250 ms timer polls them. The timer starts
      ' disabled and is switched on by the engine ready event or the Enabled setter.
      mTimer = New Timer
      mTimer.Interval = 250
      mPositionUnit = units.length.mil
      dgvPosition.Columns("colPosition").HeaderText = mPositionUnit.plural_name.ToLower
      CheckIfHomed()
    End If
    ' Travel is the Misumi stage's 50 mm, else taken from the part-motion lead-screw length first,
    ' then fringe-motion, and otherwise 2000 mil. The relative box spans -travel..+travel and the
    ' absolute box spans 0..travel in the display unit.
    If mMaxTravel IsNot Nothing Then
    ElseIf DriverMgr.singleton.drv_part_motion.global_properties.exists(IMotionDriver.PropertyName.LeadScrewLength) Then
      mMaxTravel = New Single_w_length(DriverMgr.singleton.drv_part_motion.global_properties(IMotionDriver.PropertyName.LeadScrewLength).val)
    ElseIf DriverMgr.singleton.drv_fringe_motion.global_properties.exists(IMotionDriver.PropertyName.LeadScrewLength) Then
      mMaxTravel = New Single_w_length(DriverMgr.singleton.drv_fringe_motion.global_properties(IMotionDriver.PropertyName.LeadScrewLength).val)
    Else
      mMaxTravel = New Single_w_length(2000.0!, units.length.mil)
    End If
    ' With the default 2000 mil travel shown in mils, the relative box spans -2000..2000 and the
    ' absolute box spans 0..2000. For Misumi the 50 mm travel gives -50..50 and 0..50.
    nudMoveRelative.Minimum = Decimal.Negate(mMaxTravel.val_as(mPositionUnit))
    nudMoveRelative.Maximum = mMaxTravel.val_as(mPositionUnit)
    nudMoveToAbsolute.Minimum = 0
    nudMoveToAbsolute.Maximum = mMaxTravel.val_as(mPositionUnit)

    mFarAboveNear = FarAboveNear
    If mFarAboveNear = False Then
      Dim temp As Point
      temp = btnJogNear.Location
      btnJogNear.Location = btnJogFar.Location
      btnJogFar.Location = temp
    End If
    ' The panel stays disabled until an engine ready or failure event, or the Enabled setter,
    ' turns it on.
    mPanel.Enabled = False

    mPanel.Height = btnMove.Bottom + 12

    ' Engine events are forwarded to the UI thread through mPanel.Invoke by the handlers at the
    ' end of the class.
    AddHandler EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Engine_ENGINE_STATE_CHANGED
    AddHandler EventMgr.singleton.FAILURE, AddressOf Engine_FAILURE
  End Sub

  Public ReadOnly Property Control() As Panel
    Get
      Return mPanel
    End Get
  End Property

  ''' <summary>
  ''' The Misumi controller reports an absolute position, so it counts as homed.
  ''' </summary>
  Public Sub CheckIfHomed()
    ' Only PartMotion and FringeMotion query their driver. The cached mHomed both gates the
    ' absolute radio button and decides whether UpdateLabel fills the absolute row, so call this
    ' again after homing for the control to pick up the new state.
    Select Case mControlSource
      Case ControlSourceValue.PartMotion
        mHomed = DriverMgr.singleton.drv_part_motion.homed
      Case ControlSourceValue.FringeMotion
        mHomed = DriverMgr.singleton.drv_fringe_motion.homed
      Case ControlSourceValue.Misumi
        mHomed = True
    End Select
    rbtMoveToAbsolute.Enabled = mHomed
  End Sub

  Private Delegate Sub MisumiPositionDelegate(ByVal sender As Object, ByVal Position As Single_w_length)
  ''' <summary>
  ''' Raised by the stage, so the work is marshalled to the UI thread with a blocking Invoke before
  ''' the grid is touched. Invoke needs mPanel's window handle to exist.
  ''' </summary>
  Private Sub SingleAxisMisumi_PositionChanged(ByVal sender As Object, ByVal Position As Single_w_length)
    mPanel.Invoke(New MisumiPositionDelegate(AddressOf SingleAxisMisumi_PositionChanged_Handler), {sender, Position})
  End Sub
  ''' <summary>
  ''' Does for the Misumi source what mTimer_Tick does for the drivers.
  ''' </summary>
  Private Sub SingleAxisMisumi_PositionChanged_Handler(ByVal sender As Object, ByVal Position As Single_w_length)
    UpdateLabel()
    UpdateAbsolutePosition()
  End Sub

  Public Property SpeedVisible() As Boolean
    Get
      Return Me.cmbMoveSpeed.Visible
    End Get
    Set(ByVal value As Boolean)
      Me.lblMoveSpeed.Visible = value
      Me.cmbMoveSpeed.Visible = value
    End Set
  End Property

  Public Property PositionUpdateInterval() As Single_w_time
    Get
      ' Requires a driver source, because mTimer exists only then.
      Return New Single_w_time(mTimer.Interval, units.time.millisecond)
    End Get
    Set(ByVal value As Single_w_time)
      ' Converts any time unit to whole timer milliseconds: 0.5 seconds becomes 500.
      mTimer.Interval = value.val_as(VelmeRel.Utility.units.time.millisecond)
    End Set
  End Property

  ''' <summary>
  ''' The far button's text also sets the sign convention for relative moves in btnMove_Click, so
  ''' changing it can reverse the direction of a move.
  ''' </summary>
  Public Property FarMotion() As String
    Get
      Return btnJogFar.Text
    End Get
    Set(ByVal value As String)
      btnJogFar.Text = value
    End Set
  End Property

  Public Property NearMotion() As String
    Get
      Return btnJogNear.Text
    End Get
    Set(ByVal value As String)
      btnJogNear.Text = value
    End Set
  End Property

  Public Property Enabled() As Boolean
    Get
      Return mPanel.Enabled
    End Get
    Set(ByVal value As Boolean)
      ' Disabling stops the polling and then blocks the calling thread for two timer intervals,
      ' which is 500 ms at the default 250.
      If mTimer IsNot Nothing Then
        mTimer.Enabled = value
        If value = False Then
          Threading.Thread.Sleep(mTimer.Interval * 2)
        End If
      End If
      mPanel.Enabled = value
    End Set
  End Property

  Public Property AbsolutePositionAvailable() As Boolean
    Get
      Return rbtMoveToAbsolute.Enabled
    End Get
    Set(ByVal value As Boolean)
      ' Ignored for Misumi, where CheckIfHomed keeps absolute moves enabled. Disabling the
      ' absolute option while it is selected moves the selection back to Move Relative.
      If mControlSource <> ControlSourceValue.Misumi Then
        rbtMoveToAbsolute.Enabled = value
        If rbtMoveToAbsolute.Enabled = False Then
          If rbtMoveToAbsolute.Checked = True Then
            rbtMoveRelative.Checked = True
          End If
        End If
      End If
    End Set
  End Property

  Public Property PositionDecimalPlaces() As Integer
    Get
      Return mPositionDecimalPlaces
    End Get
    Set(ByVal value As Integer)
      ' Ignored for Misumi, which always shows two decimals. Negative counts throw and zero is
      ' allowed.
      If mControlSource <> ControlSourceValue.Misumi Then
        If value < 0 Then
          Throw New Exception("PositionDecimalPlaces must be greater than zero.")
        Else
          mPositionDecimalPlaces = value
        End If
      End If
    End Set
  End Property

  Public Property PositionUnit() As units.length
    Get
      Return mPositionUnit
    End Get
    Set(ByVal value As units.length)
      ' Misumi positions are fixed to millimetres, so a unit change is refused for that source.
      If mControlSource = ControlSourceValue.Misumi Then
        Throw New Exception("PositionUnit property is not supported when ControlSource is Misumi.")
      Else
        If value IsNot Nothing Then
          If value.is_none Then
            Throw New Exception("'None' units not supported.")
          End If
        End If

        ' A new unit rescales the entered values and their limits, relabels the column and redraws
        ' the rows. Setting the same unit again does nothing.
        If mPositionUnit <> value Then
          Dim unit As units.length = mPositionUnit
          mPositionUnit = value

          ' The limits are opened wide first because NumericUpDown.Value throws when assigned
          ' outside Minimum..Maximum. A value converted to a smaller unit can exceed the old
          ' limits: 10 mm entered under a 50 mm limit becomes about 393.7 mil.
          nudMoveRelative.Minimum = Decimal.MinValue
          nudMoveRelative.Maximum = Decimal.MaxValue
          nudMoveToAbsolute.Maximum = Decimal.MaxValue

          nudMoveRelative.Value = New Single_w_length(nudMoveRelative.Value, unit).val_as(mPositionUnit)
          nudMoveToAbsolute.Value = New Single_w_length(nudMoveToAbsolute.Value, unit).val_as(mPositionUnit)

          ' The limits are then rebuilt from mMaxTravel in the new unit. The absolute Minimum
          ' stays 0 throughout.
          nudMoveRelative.Minimum = Decimal.Negate(mMaxTravel.val_as(mPositionUnit))
          nudMoveRelative.Maximum = mMaxTravel.val_as(mPositionUnit)
          nudMoveToAbsolute.Maximum = mMaxTravel.val_as(mPositionUnit)

          dgvPosition.Columns("colPosition").HeaderText = mPositionUnit.plural_name.ToLower

          ' Redisplays the required position in the new unit.
          If mMeasurementPosition IsNot Nothing Then
            Select Case mControlSource
              Case ControlSourceValue.Misumi
                dgvPosition.Rows(2).Cells("colPosition").Value = mMeasurementPosition.val_as(units.length.millimeter).ToString("F2")
              Case Else
                dgvPosition.Rows(2).Cells("colPosition").Value = mMeasurementPosition.val_as(mPositionUnit).ToString("F0")
            End Select
          End If

          UpdateLabel()
          UpdateAbsolutePosition()
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Setting a value shows it, enables the Move To Req Meas Position option and refreshes the rows,
  ''' so the absolute value is recoloured against the new target. Setting Nothing shows n/a,
  ''' reselects Move Relative and disables that option. Both paths raise PanelResized.
  ''' </summary>
  Public Property MeasurementPosition() As Single_w_length
    Get
      Return mMeasurementPosition
    End Get
    Set(ByVal value As Single_w_length)
      ' A length with no unit is refused before anything changes.
      If value IsNot Nothing Then
        If value.unit.is_none Then
          Throw New Exception("'None' units not supported.")
        End If
      End If

      mMeasurementPosition = value
      If mMeasurementPosition IsNot Nothing Then
        Select Case mControlSource
          Case ControlSourceValue.Misumi
            dgvPosition.Rows(2).Cells("colPosition").Value = mMeasurementPosition.val_as(units.length.millimeter).ToString("F2")
          Case Else
            ' Driver sources show the target in the display unit with no decimals, so 127.4 mil
            ' shows as 127.
            dgvPosition.Rows(2).Cells("colPosition").Value = mMeasurementPosition.val_as(mPositionUnit).ToString("F0")
        End Select
        rbtMoveToRequiredMeasurementPosition.Enabled = True
        UpdateLabel()
        UpdateAbsolutePosition()
      Else
        dgvPosition.Rows(2).Cells("colPosition").Value = "n/a"
        rbtMoveRelative.Checked = True
        rbtMoveToRequiredMeasurementPosition.Enabled = False
      End If

      RaiseEvent PanelResized(Me)
    End Set
  End Property

  Private Sub btnJogFar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    ' The combo box text is an enum name, so Parse yields the speed. Medium gives a jog speed of
    ' 30 mil.
    Dim value As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        DriverMgr.singleton.drv_fringe_motion.start_jog_farther(New Single_w_length(value, units.length.mil))
      Case ControlSourceValue.PartMotion
        DriverMgr.singleton.drv_part_motion.start_jog_farther(New Single_w_length(value, units.length.mil))
      Case ControlSourceValue.Misumi
        ' Jogs far only while the stage is below the TopLimit read at construction. At or above
        ' that limit the press does nothing and MisumiJogging stays False.
        If Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition < MisumiMaxAbsolutePosition Then
          MisumiJogging = True
          Globals.Singleton.SingleAxisMisumi.JogFarther()
        End If
    End Select
  End Sub

  Private Sub btnJogFar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        DriverMgr.singleton.drv_fringe_motion.stop_jog()
      Case ControlSourceValue.PartMotion
        DriverMgr.singleton.drv_part_motion.stop_jog()
      Case ControlSourceValue.Misumi
        ' Stops only a jog this control started. Once the stage has reached the limit, no stop
        ' command is sent.
        If MisumiJogging = True Then
          MisumiJogging = False
          If Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition < MisumiMaxAbsolutePosition Then
            Globals.Singleton.SingleAxisMisumi.StopMotion()
          End If
        End If
    End Select
  End Sub

  Private Sub btnJogNear_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Dim value As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        DriverMgr.singleton.drv_fringe_motion.start_jog_nearer(New Single_w_length(value, units.length.mil))
      Case ControlSourceValue.PartMotion
        DriverMgr.singleton.drv_part_motion.start_jog_nearer(New Single_w_length(value, units.length.mil))
      Case ControlSourceValue.Misumi
        ' Near jogging is bounded by position 0.
        If Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition > 0 Then
          MisumiJogging = True
          Globals.Singleton.SingleAxisMisumi.JogNearer()
        End If
    End Select
  End Sub

  Private Sub btnJogNear_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        DriverMgr.singleton.drv_fringe_motion.stop_jog()
      Case ControlSourceValue.PartMotion
        DriverMgr.singleton.drv_part_motion.stop_jog()
      Case ControlSourceValue.Misumi
        If MisumiJogging = True Then
          MisumiJogging = False
          If Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition > 0 Then
            Globals.Singleton.SingleAxisMisumi.StopMotion()
          End If
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Maps the speed names to Misumi controller speeds: Slow 10, Medium 40 and Fast 70. Any other
  ''' value leaves the function's default of 0.
  ''' </summary>
  Private Function MisumiJogSpeed(ByVal Speed As MoveSpeedValue) As Integer
    Select Case Speed
      Case MoveSpeedValue.Slow
        MisumiJogSpeed = 10
      Case MoveSpeedValue.Medium
        MisumiJogSpeed = 40
      Case MoveSpeedValue.Fast
        MisumiJogSpeed = 70
    End Select
  End Function

  ''' <summary>
  ''' Writes the new speed to the controller at once, so it takes effect before the next jog.
  ''' </summary>
  Private Sub cmbMoveSpeed_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
    If mControlSource = ControlSourceValue.Misumi Then
      Dim Speed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
      Globals.Singleton.SingleAxisMisumi.MisumiC1.Parameter(MisumiC1.ParameterNumberValue.CurrentSpeed) = MisumiJogSpeed(Speed)
    End If
  End Sub

  ''' <summary>
  ''' Longest travel of the axis, set in the constructor. It bounds both entry boxes and is reused
  ''' when PositionUnit changes.
  ''' </summary>
  Private mMaxTravel As Single_w_length
  ''' <summary>
  ''' Driver sources reset their own relative counter. The Misumi source keeps the offset locally
  ''' and shows 0.00 at once instead of waiting for the next position event.
  ''' </summary>
  Private Sub btnResetToZero_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        DriverMgr.singleton.drv_fringe_motion.reset_rel_pos()
      Case ControlSourceValue.PartMotion
        DriverMgr.singleton.drv_part_motion.reset_rel_pos()
      Case ControlSourceValue.Misumi
        mMisumiAbsoluteOffset = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, units.length.millimeter)
        dgvPosition.Rows(1).Cells("colPosition").Value = "0.00"
        dgvPosition.Refresh()
    End Select
  End Sub

  ''' <summary>
  ''' Each radio handler enables only the entry box that its move mode reads. Required-position mode
  ''' uses neither box.
  ''' </summary>
  Private Sub rbtMoveRelative_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    nudMoveToAbsolute.Enabled = False
    nudMoveRelative.Enabled = True
  End Sub

  Private Sub rbtMoveToAbsolute_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    nudMoveRelative.Enabled = False
    nudMoveToAbsolute.Enabled = True
  End Sub

  Private Sub rbtMoveToRequiredMeasurementPosition_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    nudMoveRelative.Enabled = False
    nudMoveToAbsolute.Enabled = False
  End Sub

  ''' <summary>
  ''' A zero relative distance returns before AutoMoveStart, so the host sees no start/end pair for
  ''' a move that would do nothing.
  ''' </summary>
  Private Sub btnMove_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    If rbtMoveRelative.Checked = True Then
      If nudMoveRelative.Value = 0 Then Exit Sub
    End If

    Try
      RaiseEvent AutoMoveStart(Me)

      If rbtMoveRelative.Checked = True Then
        Dim distance As Decimal = nudMoveRelative.Value
        Dim moveFarther As Boolean
        If distance = 0 Then
          Exit Sub
        ElseIf distance > 0 Then
          ' Direction comes from the text of the far jog button, not from the sign alone: a
          ' positive distance moves up, so it moves nearer only if that text contains "down", and
          ' a negative distance moves farther only if it does. A far button that names neither
          ' direction takes the sign as far (+) or near (-).
          If FarMotion.ToLower.Contains("down") = False Then
            moveFarther = True
          End If
        Else
          If FarMotion.ToLower.Contains("down") = True Then
            moveFarther = True
          End If
        End If
        ' The move calls take an unsigned distance plus a direction, so the sign is dropped here
        ' after it has set moveFarther. An entry of -25 mil moves 25 mil in the direction chosen
        ' above.
        Dim relativePosition As New Single_w_length(Math.Abs(nudMoveRelative.Value), mPositionUnit)
        Select Case mControlSource
          Case ControlSourceValue.FringeMotion
            Dim moveSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            If moveFarther = True Then
              ' Speed goes to the drivers as a length in mils, for example Medium as 30 mil.
              DriverMgr.singleton.drv_fringe_motion.move_farther(relativePosition, New Single_w_length(moveSpeed, units.length.mil))
            Else
              DriverMgr.singleton.drv_fringe_motion.move_nearer(relativePosition, New Single_w_length(moveSpeed, units.length.mil))
            End If
          Case ControlSourceValue.PartMotion
            Dim moveSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            If moveFarther = True Then
              DriverMgr.singleton.drv_part_motion.move_farther(relativePosition, New Single_w_length(moveSpeed, units.length.mil))
            Else
              DriverMgr.singleton.drv_part_motion.move_nearer(relativePosition, New Single_w_length(moveSpeed, units.length.mil))
            End If
          Case ControlSourceValue.Misumi
            Dim MotorSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            ' Misumi moves pass the controller speed from MisumiJogSpeed instead, so Medium moves
            ' at 40.
            Dim MisumiSpeed As Integer = MisumiJogSpeed(MotorSpeed)
            If moveFarther = True Then
              Globals.Singleton.SingleAxisMisumi.MoveFarther(relativePosition, MisumiSpeed, 100, 100)
            Else
              Globals.Singleton.SingleAxisMisumi.MoveNearer(relativePosition, MisumiSpeed, 100, 100)
            End If
        End Select
      Else
        Dim moveTo As Single_w_length
        If rbtMoveToAbsolute.Checked = True Then
          ' The absolute target is read in the current display unit, so 500 entered while showing
          ' mils targets 500 mil.
          moveTo = New Single_w_length(nudMoveToAbsolute.Value, mPositionUnit)
        Else
          ' The required position is the target itself, not the rounded text of its grid cell.
          moveTo = mMeasurementPosition
        End If
        Select Case mControlSource
          Case ControlSourceValue.FringeMotion
            Dim moveSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            ' Absolute moves use the same mil-valued speed as the relative moves above.
            DriverMgr.singleton.drv_fringe_motion.abs_pos(moveTo, New Single_w_length(moveSpeed, units.length.mil))
          Case ControlSourceValue.PartMotion
            Dim moveSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            DriverMgr.singleton.drv_part_motion.abs_pos(moveTo, New Single_w_length(moveSpeed, units.length.mil))
          Case ControlSourceValue.Misumi
            Dim MotorSpeed As MoveSpeedValue = [Enum].Parse(GetType(MoveSpeedValue), cmbMoveSpeed.SelectedItem.ToString)
            Dim MisumiSpeed As Integer = MisumiJogSpeed(MotorSpeed)
            Globals.Singleton.SingleAxisMisumi.MoveTo(moveTo, MisumiSpeed, 100, 100)
        End Select
      End If
    Catch ex As Exception
      ' A failure from the move call is shown to the user instead of propagating. The Finally
      ' block still ends the move and refreshes the rows.
      MessageBox.Show(ex.Message, "Move", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      RaiseEvent AutoMoveEnd(Me)
      UpdateLabel()
    End Try
  End Sub

  Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
    UpdateLabel()
    UpdateAbsolutePosition()
  End Sub

  ''' <summary>
  ''' Returns Nothing while mHomed is False, so callers must test the result or mHomed before using
  ''' it.
  ''' </summary>
  Private Function CurrentAbsolutePosition() As Single_w_length
    CurrentAbsolutePosition = Nothing
    If mHomed = False Then
      Exit Function
    End If

    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        CurrentAbsolutePosition = DriverMgr.singleton.drv_fringe_motion.abs_pos
      Case ControlSourceValue.PartMotion
        CurrentAbsolutePosition = DriverMgr.singleton.drv_part_motion.abs_pos
      Case ControlSourceValue.Misumi
        CurrentAbsolutePosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, units.length.millimeter)
    End Select
  End Function

  ''' <summary>
  ''' Driver sources report their own relative counter, while the Misumi source derives it locally.
  ''' </summary>
  Private Function CurrentRelativePosition() As Single_w_length
    Select Case mControlSource
      Case ControlSourceValue.FringeMotion
        CurrentRelativePosition = DriverMgr.singleton.drv_fringe_motion.rel_pos
      Case ControlSourceValue.PartMotion
        CurrentRelativePosition = DriverMgr.singleton.drv_part_motion.rel_pos
      Case ControlSourceValue.Misumi
        ' The Misumi relative position is the current position minus the offset. With the offset
        ' at 10.00 mm and the stage at 12.50 mm, it shows 2.50. Before any reset it equals the
        ' absolute position.
        If mMisumiAbsoluteOffset IsNot Nothing Then
          CurrentRelativePosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition - mMisumiAbsoluteOffset.val_as(units.length.millimeter), units.length.millimeter)
        Else
          CurrentRelativePosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, units.length.millimeter)
        End If
    End Select
  End Function

  ''' <summary>
  ''' Skips the update when there is no homed reading or when the reading equals the last one
  ''' accepted. Otherwise it stores the reading as the new reference.
  ''' </summary>
  Private Sub UpdateAbsolutePosition()
    Dim position As Single_w_length = CurrentAbsolutePosition()

    'no update needed
    If position Is Nothing OrElse mPreviousAbsolutePosition = position Then
      Exit Sub
    Else
      mPreviousAbsolutePosition = position
    End If

    Dim foreColor As Color = Color.Black
    If mMeasurementPosition IsNot Nothing Then
      If OutsideAllowableMeasurementPositionRange() Is Nothing Then
        foreColor = Color.Green
      Else
        foreColor = Color.DarkOrange
      End If
    End If

    Select Case mControlSource
      Case ControlSourceValue.Misumi
      Case Else
    End Select
  End Sub

  ''' <summary>
  ''' Refreshes the relative row on every call and the absolute row only when homed. The absolute
  ''' value is coloured green within tolerance of the required position, dark orange outside it and
  ''' black when there is no target. Misumi rows use two decimals in millimetres; driver rows use
  ''' mPositionDecimalPlaces in the display unit, so 3 places shows 12.345.
  ''' </summary>
  Private Sub UpdateLabel()
    Dim relativePosition As Single_w_length = CurrentRelativePosition()
    Select Case mControlSource
      Case ControlSourceValue.Misumi
        dgvPosition.Rows(1).Cells("colPosition").Value = relativePosition.val_as(units.length.millimeter).ToString("F2")
      Case Else
        dgvPosition.Rows(1).Cells("colPosition").Value = relativePosition.val_as(mPositionUnit).ToString("F" & mPositionDecimalPlaces)
    End Select

    ' When not homed, the absolute row keeps its earlier text (n/a at start) and only the relative
    ' row is repainted.
    If mHomed = False Then
      dgvPosition.Refresh()
      Exit Sub
    End If

    Dim position As Single_w_length = CurrentAbsolutePosition()
    If mMeasurementPosition Is Nothing Then
      dgvPosition.Rows(0).Cells("colPosition").Style.ForeColor = Color.Black
    ElseIf OutsideAllowableMeasurementPositionRange() Is Nothing Then
      dgvPosition.Rows(0).Cells("colPosition").Style.ForeColor = Color.Green
    Else
      dgvPosition.Rows(0).Cells("colPosition").Style.ForeColor = Color.DarkOrange
    End If

    Select Case mControlSource
      Case ControlSourceValue.Misumi
        dgvPosition.Rows(0).Cells("colPosition").Value = position.val_as(units.length.millimeter).ToString("F2")
      Case Else
        dgvPosition.Rows(0).Cells("colPosition").Value = position.val_as(mPositionUnit).ToString("F" & mPositionDecimalPlaces)
    End Select
    dgvPosition.Refresh()
  End Sub

  ''' <summary>
  ''' Returns Nothing when there is no target or when the absolute position lies within the unit's
  ''' tolerance. Otherwise it returns the signed deviation, position minus target, in the display
  ''' unit. Tolerance is 1 mil, 5 micron or 0.5 mm, and any other unit gets 0. With a 100 mil
  ''' target, 101.5 mil returns 1.5 mil and 100.8 mil returns Nothing.
  ''' </summary>
  Public Function OutsideAllowableMeasurementPositionRange() As Single_w_length
    If mMeasurementPosition Is Nothing Then
      OutsideAllowableMeasurementPositionRange = Nothing
      Exit Function
    End If

    Dim Relpos As Single
    ' Relpos holds the absolute position, which is Nothing until homed. This therefore needs a
    ' homed axis, which UpdateLabel ensures before calling it.
    Relpos = CurrentAbsolutePosition().val_as(mPositionUnit)
    Dim allowableDeviation As Single
    Select Case mPositionUnit
      Case units.length.mil
        allowableDeviation = 1.0!
      Case units.length.micron
        allowableDeviation = 5.0!
      Case units.length.millimeter
        allowableDeviation = 0.5!
    End Select
    If Relpos < mMeasurementPosition.val_as(mPositionUnit) - allowableDeviation Or Relpos > mMeasurementPosition.val_as(mPositionUnit) + allowableDeviation Then
      OutsideAllowableMeasurementPositionRange = New Single_w_length(Relpos - mMeasurementPosition.val_as(mPositionUnit), mPositionUnit)
    Else
      OutsideAllowableMeasurementPositionRange = Nothing
    End If
  End Function

  ''' <summary>
  ''' Engine events are dropped while the panel is hidden. Otherwise they are run on the UI thread
  ''' with Invoke.
  ''' </summary>
  Private Sub Engine_ENGINE_STATE_CHANGED(ByVal e As EventEngineStateChanged)
    If mPanel.Visible Then
      mPanel.Invoke(New EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Engine_ENGINE_STATE_CHANGED_Handler), {e})
    End If
  End Sub
  Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As EventEngineStateChanged)
    ' Only the ready state enables the panel and the polling timer. Every other state disables
    ' both, so no jog or move can start.
    If e.state = AnalysisEngine.State_t.ready Then
      mPanel.Enabled = True
      If mTimer IsNot Nothing Then mTimer.Enabled = True
    Else
      mPanel.Enabled = False
      If mTimer IsNot Nothing Then mTimer.Enabled = False
    End If
  End Sub

  Private Sub Engine_FAILURE(ByVal e As EventFailure)
    If mPanel.Visible Then
      mPanel.Invoke(New EventMgr.FAILURE_delegate(AddressOf Engine_FAILURE_Handler), {e})
    End If
  End Sub
  ''' <summary>
  ''' A failure re-enables the panel and the polling whatever state the engine was in.
  ''' </summary>
  Private Sub Engine_FAILURE_Handler(ByVal e As EventFailure)
    mPanel.Enabled = True
    If mTimer IsNot Nothing Then mTimer.Enabled = True
  End Sub
End Class
