Imports VelmeRel.Engine

''' <summary>
''' Modal e-stop window: the e-stop messages, whether the e-stop is still engaged (polled from the
''' engine), an alarm acknowledge button for the thermal sources that need one, and End Program.
''' It has no close box; the main window hides it when the engine clears the e-stop.
''' </summary>
Public Class frmEStop
    Inherits System.Windows.Forms.Form
    Implements IfrmEStop

    ''' <summary>
    ''' Raised only by the End Program button, after polling has stopped; what happens next is up to
    ''' the handler.
    ''' </summary>
    Public Event EndProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs) Implements IfrmEStop.EndProgram_Click

    Private lblTitle As Label
    Private txtMessage As TextBox
    Private lblCondition As Label
    Private btnAlarmAcknowledge As Button
    Private btnEndProgram As Button
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on tmrPoll_Tick attaches to the timer created
    ''' in the constructor.
    ''' </summary>
    Private WithEvents tmrPoll As System.Windows.Forms.Timer

    Public Sub New(ByVal Message As String)
        Me.Text = "Emergency Stop"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' With no close box, the window goes away only through IfrmEStop.Hide.
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(440, 250)

        lblTitle = New Label With {.Text = "EMERGENCY STOP", .ForeColor = Color.Red, .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter,
                                   .Location = New Point(12, 10), .Size = New Size(416, 30)}
        lblTitle.Font = New Font(lblTitle.Font.FontFamily, 16, FontStyle.Bold)
        Me.Controls.Add(lblTitle)

        txtMessage = New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .TabStop = False,
                                       .Location = New Point(12, lblTitle.Bottom + 8), .Size = New Size(416, 110)}
        Me.Controls.Add(txtMessage)

        lblCondition = New Label With {.AutoSize = False, .Location = New Point(12, txtMessage.Bottom + 8), .Size = New Size(416, 20)}
        Me.Controls.Add(lblCondition)

        btnEndProgram = New Button With {.Text = "End Program", .Size = New Size(100, 25)}
        ' Bottom-right corner with 12 px margins: x = 440 − 100 − 12 = 328, y = 250 − 25 − 12 =
        ' 213.
        btnEndProgram.Location = New Point(Me.ClientSize.Width - btnEndProgram.Width - 12, Me.ClientSize.Height - btnEndProgram.Height - 12)
        AddHandler btnEndProgram.Click, AddressOf btnEndProgram_Click
        Me.Controls.Add(btnEndProgram)

        btnAlarmAcknowledge = New Button With {.Text = "Acknowledge Alarm", .Size = New Size(130, 25), .Visible = False}
        ' Hidden at first; it shares the End Program row at the left edge once
        ' AlarmAcknowledgeVisible turns it on.
        btnAlarmAcknowledge.Location = New Point(12, btnEndProgram.Top)
        AddHandler btnAlarmAcknowledge.Click, AddressOf btnAlarmAcknowledge_Click
        Me.Controls.Add(btnAlarmAcknowledge)

        ' A Windows Forms timer, so ticks run on the UI thread and may update lblCondition
        ' directly; it stays off until PollEStopConditions enables it.
        tmrPoll = New System.Windows.Forms.Timer With {.Interval = 500}
        ' Me. is needed here because the parameter Message hides the property of the same name.
        Me.Message = Message
        ' Turns polling on and fills the condition line straight away instead of waiting 500 ms
        ' for the first tick.
        PollEStopConditions = True
    End Sub

    ''' <summary>
    ''' One line per message text; an e-stop without messages gets a plain notice.
    ''' </summary>
    Public Shared Function EStopMessageString(ByVal Messages As IEnumerable(Of DriverMessage)) As String
        ' A null sequence counts as empty and blank texts are dropped: texts "A", "" and "B" give
        ' "A" and "B" on separate lines, and no usable text gives the notice.
        Dim lines As List(Of String) = If(Messages, New List(Of DriverMessage)).Select(Function(m) m.Text).Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToList()
        If lines.Count = 0 Then Return "The emergency stop is engaged."
        Return String.Join(vbCrLf, lines)
    End Function

    Public Property Message() As String Implements IfrmEStop.Message
        Get
            Return txtMessage.Text
        End Get
        Set(ByVal value As String)
            txtMessage.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Turning polling off stops the timer and hides the condition line; the last text stays and is
    ''' refreshed when polling is turned back on.
    ''' </summary>
    Public Property PollEStopConditions() As Boolean Implements IfrmEStop.PollEStopConditions
        Get
            Return tmrPoll.Enabled
        End Get
        Set(ByVal value As Boolean)
            tmrPoll.Enabled = value
            lblCondition.Visible = value
            If value Then ShowEStopCondition()
        End Set
    End Property

    Public Property AlarmAcknowledgeVisible() As Boolean Implements IfrmEStop.AlarmAcknowledgeVisible
        Get
            Return btnAlarmAcknowledge.Visible
        End Get
        Set(ByVal value As Boolean)
            btnAlarmAcknowledge.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The interface members are implemented privately and forward to the Form's own members, which
    ''' share their names.
    ''' </summary>
    Private Property IfrmEStop_TopMost() As Boolean Implements IfrmEStop.TopMost
        Get
            Return Me.TopMost
        End Get
        Set(ByVal value As Boolean)
            Me.TopMost = value
        End Set
    End Property

    Private ReadOnly Property IfrmEStop_Visible() As Boolean Implements IfrmEStop.Visible
        Get
            Return Me.Visible
        End Get
    End Property

    ''' <summary>
    ''' Blocks until IfrmEStop.Hide sets a DialogResult.
    ''' </summary>
    Private Function IfrmEStop_ShowDialog() As DialogResult Implements IfrmEStop.ShowDialog
        Return Me.ShowDialog()
    End Function

    Private Sub IfrmEStop_Hide() Implements IfrmEStop.Hide
        ' Setting DialogResult ends a modal ShowDialog; a window shown modelessly is simply
        ' hidden.
        If Me.Modal Then Me.DialogResult = DialogResult.Cancel Else Me.Hide()
    End Sub

    Private Sub ShowEStopCondition()
        ' Reads the engine's e-stop flag on each poll, so the line moves between red and normal
        ' text as the button is pressed and released.
        If AnalysisEngine.singleton.estop Then
            lblCondition.Text = "The e-stop is engaged. Release it to continue."
            lblCondition.ForeColor = Color.Red
        Else
            lblCondition.Text = "The e-stop is released. Waiting for the system to clear it..."
            lblCondition.ForeColor = SystemColors.ControlText
        End If
    End Sub

    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPoll.Tick
        ShowEStopCondition()
    End Sub

    ''' <summary>
    ''' An unresponsive thermocouple configured as an alarm holds the thermal source until it is
    ''' acknowledged on the temperature controller.
    ''' </summary>
    Private Sub btnAlarmAcknowledge_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The click does nothing when no temperature controller driver is available.
        Dim controller = DriverMgr.singleton.drv_temperature_controller()
        If controller IsNot Nothing Then controller.UnresponsiveThermocoupleWarningAcknowledge()
    End Sub

    Private Sub btnEndProgram_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer is stopped before the event is raised so no poll runs while the handler ends
        ' the program.
        tmrPoll.Enabled = False
        RaiseEvent EndProgram_Click(Me, e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The timer was created without a component container, so it is disposed here.
        If disposing AndAlso tmrPoll IsNot Nothing Then tmrPoll.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
