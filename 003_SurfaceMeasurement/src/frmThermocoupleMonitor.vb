Imports VelmeRel.Controls
Imports VelmeRel.Engine

''' <summary>
''' The temperature controller's live readings, twice a second: the setpoint, each thermocouple and
''' each power output. Where the controller has exhaust power, it can be set here too.
''' </summary>
Public Class frmThermocoupleMonitor
    Inherits OkDialog

    Private lvReadings As ListView
    Private nudExhaustPower As NumericUpDown
    Private WithEvents btnApplyExhaustPower As Button
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so ShowReadings can update the ListView
    ''' directly without marshalling.
    ''' </summary>
    Private WithEvents tmrUpdate As System.Windows.Forms.Timer

    Public Sub New()
        Text = "Thermocouple Monitor"
        OK_Button.Text = "Close"
        ClientSize = New Size(320, 400)
        lvReadings = New ListView With {.View = View.Details, .FullRowSelect = True, .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .Location = New Point(12, 12), .Size = New Size(296, 300), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        lvReadings.Columns.Add("Channel", 180)
        lvReadings.Columns.Add("Value", 90, HorizontalAlignment.Right)
        Controls.Add(lvReadings)
        ' The exhaust controls are created only when the controller supports exhaust power.
        ' Otherwise nudExhaustPower and btnApplyExhaustPower stay Nothing, and the Apply handler
        ' can never run.
        If DriverMgr.singleton.drv_temperature_controller.ExhaustPowerSupported Then
            Controls.Add(New Label With {.Text = "Exhaust Power (%)", .AutoSize = True, .Location = New Point(12, 326)})
            ' Minimum and Maximum are set before Value in the initializer, and the driver's value
            ' is clamped into 0..100. NumericUpDown throws when Value falls outside its range, so
            ' a reading of 120 shows as 100.
            nudExhaustPower = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Width = 60, .Location = New Point(130, 324),
                .Value = Math.Min(Math.Max(DriverMgr.singleton.drv_temperature_controller.exhaust_power, 0), 100)}
            btnApplyExhaustPower = New Button With {.Text = "Apply", .Size = New Size(67, 23), .Location = New Point(200, 322)}
            Controls.Add(nudExhaustPower)
            Controls.Add(btnApplyExhaustPower)
        End If
        ' 500 ms gives two readings per second. The timer starts in OnLoad, not here, so no tick
        ' arrives before the form exists on screen.
        tmrUpdate = New System.Windows.Forms.Timer With {.Interval = 500}
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Fills the list at once instead of leaving it empty until the first tick 500 ms later.
        ShowReadings()
        tmrUpdate.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stops the ticks before the base close handling, so no further update reaches the closed
        ' form's list.
        tmrUpdate.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ShowReadings()
    End Sub

    Private Sub ShowReadings()
        Dim tc As Drivers.ITemperatureController = DriverMgr.singleton.drv_temperature_controller
        ' All rows are gathered first and then applied in one pass. If the driver throws partway,
        ' the rows read so far are kept and an Error row is added after them.
        Dim rows As New List(Of String())
        Try
            rows.Add({"Setpoint", tc.setpoint.ToString("F1") & " °C"})
            Dim temperatures() As Single = tc.temperatures()
            ' The bound is the smaller of the user thermocouple count and the array length, so a
            ' short array is never indexed past its end. With 4 user thermocouples but 3 readings,
            ' 3 rows are shown.
            For i As Integer = 0 To Math.Min(tc.tc_count_user, temperatures.Length) - 1
                ' NaN readings are shown as n/a.
                rows.Add({tc.tc_names(i), If(Single.IsNaN(temperatures(i)), "n/a", temperatures(i).ToString("F1") & " °C")})
            Next
            Dim power() As Single = tc.power_out()
            ' As above, the loop runs only as far as both the name list and the reading array
            ' reach.
            For i As Integer = 0 To Math.Min(tc.power_out_names.Count, power.Length) - 1
                rows.Add({tc.power_out_names(i), power(i).ToString("F0") & " %"})
            Next
        Catch ex As Exception
            rows.Add({"Error", ex.Message})
        End Try
        lvReadings.BeginUpdate()
        ' Existing items are rewritten in place rather than the list being cleared each tick. The
        ' same ListViewItem objects therefore survive, along with any selection on them.
        For i As Integer = 0 To rows.Count - 1
            If i < lvReadings.Items.Count Then
                lvReadings.Items(i).Text = rows(i)(0)
                ' SubItems(1) exists because every item is created from a two-string row.
                lvReadings.Items(i).SubItems(1).Text = rows(i)(1)
            Else
                lvReadings.Items.Add(New ListViewItem(rows(i)))
            End If
        Next
        ' Trims surplus items when fewer rows are produced than before, for example when an error
        ' row replaces the readings.
        While lvReadings.Items.Count > rows.Count
            lvReadings.Items.RemoveAt(lvReadings.Items.Count - 1)
        End While
        lvReadings.EndUpdate()
    End Sub

    Private Sub btnApplyExhaustPower_Click(sender As Object, e As EventArgs) Handles btnApplyExhaustPower.Click
        Try
            ' CInt rounds the Decimal value. Any driver failure is reported, and the box keeps the
            ' value the user entered.
            DriverMgr.singleton.drv_temperature_controller.exhaust_power = CInt(nudExhaustPower.Value)
        Catch ex As Exception
            MessageBox.Show("The exhaust power could not be set." & vbLf & ex.Message, "Thermocouple Monitor", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
