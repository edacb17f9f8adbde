Option Explicit On
Option Strict On

''' <summary>
''' Shows the ISM PLC's status bits, alarms and warnings as the PLC reports them, and offers a PLC
''' reset. Closing the window only hides it.
''' </summary>
Public Class frmIsmMachineStatus
    Inherits Form

    ''' <summary>
    ''' The PLC whose three change events are subscribed in New and unsubscribed only when the form
    ''' closes for a reason other than the user closing it.
    ''' </summary>
    Private mPlc As IsmPlc
    Private lvwStatus As ListView
    Private lstAlarms As ListBox
    Private btnResetPlc As Button
    Private mReportHostEquipmentNotReadyAlarm As Boolean
    ''' <summary>
    ''' Each list holds the enum values reported as set, and a handler replaces the whole list
    ''' rather than changing it in place; EquipmentNotReady and ShowState read all three.
    ''' </summary>
    Private mStatus As New List(Of Integer)
    Private mAlarms As New List(Of Integer)
    Private mWarnings As New List(Of Integer)

    ''' <summary>
    ''' Raised after the Reset PLC button has reset the PLC to its power-on defaults.
    ''' </summary>
    Public Event PlcReset(ByVal sender As Object)

    Public Sub New()
        MyBase.New()
        Text = "Machine Status"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ClientSize = New Size(260, 400)
        mPlc = Globals.Singleton.Ism_Plc
        lvwStatus = New ListView With {.View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .Dock = DockStyle.Top, .Height = 190}
        lvwStatus.Columns.Add("Status", 230)
        ' Each status item's text is an exact enum name, because ShowState turns the text back
        ' into its mask with Enum.Parse.
        For Each Name As String In [Enum].GetNames(GetType(IsmPlc.StatusValue))
            lvwStatus.Items.Add(Name)
        Next
        lstAlarms = New ListBox With {.Dock = DockStyle.Fill, .ForeColor = Color.DarkRed}
        btnResetPlc = New Button With {.Text = "Reset PLC", .Dock = DockStyle.Bottom, .Height = 30}
        AddHandler btnResetPlc.Click, AddressOf btnResetPlc_Click
        Controls.Add(lstAlarms)
        Controls.Add(New Label With {.Text = "Alarms and warnings:", .Dock = DockStyle.Top})
        Controls.Add(lvwStatus)
        Controls.Add(btnResetPlc)
        ' Docking is laid out from the back of the z-order forward, so the Fill list is brought to
        ' the front to take only the space left by the Top label, the Top status list and the
        ' Bottom button.
        lstAlarms.BringToFront()
        AddHandler mPlc.StatusChanged, AddressOf mPlc_StatusChanged
        AddHandler mPlc.AlarmChanged, AddressOf mPlc_AlarmChanged
        AddHandler mPlc.WarningChanged, AddressOf mPlc_WarningChanged
        ' Without an initialized PLC the lists stay empty, and an empty status list counts as not
        ' ready because PinsInitialized is absent.
        If mPlc.Initialized Then mStatus = BitsOf(mPlc.Status) : mAlarms = BitsOf(mPlc.Alarm) : mWarnings = BitsOf(mPlc.Warning)
        ShowState()
    End Sub

    ''' <summary>
    ''' While True (a host is connected), a machine that is not ready is reported as the host
    ''' alarm "Equipment not ready".
    ''' </summary>
    Public Property ReportHostEquipmentNotReadyAlarm As Boolean
        Get
            Return mReportHostEquipmentNotReadyAlarm
        End Get
        Set(value As Boolean)
            mReportHostEquipmentNotReadyAlarm = value
            ShowState()
        End Set
    End Property

    Public Property ResetPlcButtonEnabled As Boolean
        Get
            Return btnResetPlc.Enabled
        End Get
        Set(value As Boolean)
            btnResetPlc.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Not ready: the door open, the E-stop input active, the chuck pins not initialized, or an alarm.
    ''' </summary>
    Public ReadOnly Property EquipmentNotReady As Boolean
        Get
            Return mStatus.Contains(IsmPlc.StatusValue.DoorOpen) OrElse mStatus.Contains(IsmPlc.StatusValue.ExternalEStopInput) OrElse
                   Not mStatus.Contains(IsmPlc.StatusValue.PinsInitialized) OrElse mAlarms.Count > 0
        End Get
    End Property

    Private Shared Function BitsOf(ByVal Value As Integer) As List(Of Integer)
        ' A mask is kept when all of its bits are set in Value; with masks 1, 2 and 4, for
        ' example, a value of 5 gives 1 and 4.
        Return (From Mask As Integer In [Enum].GetValues(GetType(IsmPlc.StatusValue)).Cast(Of Integer)() Where (Value And Mask) = Mask).ToList
    End Function

    Private Sub ShowState()
        For Each Item As ListViewItem In lvwStatus.Items
            Dim Mask As Integer = CInt([Enum].Parse(GetType(IsmPlc.StatusValue), Item.Text))
            Item.BackColor = If(mStatus.Contains(Mask), Color.LightGreen, SystemColors.Window)
        Next
        lstAlarms.Items.Clear()
        ' The host alarm line comes first and appears only while both the property and
        ' EquipmentNotReady are True.
        If mReportHostEquipmentNotReadyAlarm AndAlso EquipmentNotReady Then lstAlarms.Items.Add("Host alarm: Equipment not ready")
        For Each Alarm As Integer In mAlarms
            lstAlarms.Items.Add("Alarm: " & [Enum].GetName(GetType(IsmPlc.AlarmValue), Alarm))
        Next
        For Each Warning As Integer In mWarnings
            lstAlarms.Items.Add("Warning: " & [Enum].GetName(GetType(IsmPlc.WarningValue), Warning))
        Next
    End Sub

    ''' <summary>
    ''' The PLC raises its events on pool threads; the lists are taken over on the window's thread.
    ''' </summary>
    Private Sub TakeOver(ByVal Target As Action)
        ' BeginInvoke needs a window handle, so before the handle exists the list is assigned at
        ' once on the calling thread and is shown by the next ShowState.
        If IsHandleCreated Then
            BeginInvoke(New Action(Sub()
                            Target()
                            ShowState()
                        End Sub))
        Else
            Target()
        End If
    End Sub

    Private Sub mPlc_StatusChanged(ByVal sender As Object, ByVal Status As List(Of Integer))
        ' The list object passed with the event is kept as it is, not copied.
        TakeOver(Sub() mStatus = Status)
    End Sub

    Private Sub mPlc_AlarmChanged(ByVal sender As Object, ByVal Alarms As List(Of Integer))
        TakeOver(Sub() mAlarms = Alarms)
    End Sub

    Private Sub mPlc_WarningChanged(ByVal sender As Object, ByVal Warnings As List(Of Integer))
        TakeOver(Sub() mWarnings = Warnings)
    End Sub

    Private Sub btnResetPlc_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' An uninitialized PLC is not reset, but PlcReset is still raised.
            If mPlc.Initialized Then mPlc.ResetToPowerOnDefaults()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Reset PLC", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed reset returns here, so PlcReset is raised only after a reset that did not
            ' throw.
            Exit Sub
        End Try
        RaiseEvent PlcReset(Me)
    End Sub

    Private Sub frmIsmMachineStatus_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' A user close only hides the form and keeps it subscribed; any other close detaches the
        ' handlers, so the PLC no longer calls into a closed form.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        Else
            RemoveHandler mPlc.StatusChanged, AddressOf mPlc_StatusChanged
            RemoveHandler mPlc.AlarmChanged, AddressOf mPlc_AlarmChanged
            RemoveHandler mPlc.WarningChanged, AddressOf mPlc_WarningChanged
        End If
    End Sub

End Class
