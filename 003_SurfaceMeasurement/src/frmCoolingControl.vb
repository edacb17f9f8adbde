Imports VelmeRel.Engine

''' <summary>
''' The exhaust power of the oven's cooling, as a small window inside the Thermal Profiler (the
''' profiler makes it a child with TopLevel = False). Apply writes the power to the temperature
''' controller; closing only hides the window, which the profiler shows again from its status bar.
''' </summary>
Public Class frmCoolingControl
    Inherits System.Windows.Forms.Form

    ''' <summary>Raised after the user's power has been written to the temperature controller.</summary>
    Public Event ExhaustPowerChanged(ByVal sender As Object)
    ''' <summary>Raised when the window has moved, so the owner can keep it in view.</summary>
    Public Event Moved(ByVal sender As Object, ByVal CurrentLocation As System.Drawing.Point)

    Private trkExhaustPower As TrackBar
    Private nudExhaustPower As NumericUpDown
    Private WithEvents btnApply As Button
    Private WithEvents btnClose As Button
    Private mSettingValue As Boolean

    Public Sub New()
        Text = "Cooling Control"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(260, 120)

        Controls.Add(New Label With {.Text = "Exhaust Power (%)", .AutoSize = True, .Location = New Point(10, 12)})
        nudExhaustPower = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Width = 60, .Location = New Point(188, 10)}
        trkExhaustPower = New TrackBar With {.Minimum = 0, .Maximum = 100, .TickFrequency = 10, .Width = 240, .Location = New Point(10, 40)}
        btnApply = New Button With {.Text = "Apply", .Size = New Size(67, 23), .Location = New Point(104, 88)}
        btnClose = New Button With {.Text = "Close", .Size = New Size(67, 23), .Location = New Point(181, 88)}
        Controls.AddRange(New Control() {nudExhaustPower, trkExhaustPower, btnApply, btnClose})
        AddHandler nudExhaustPower.ValueChanged, Sub() If Not mSettingValue Then SetShownValue(CInt(nudExhaustPower.Value))
        AddHandler trkExhaustPower.ValueChanged, Sub() If Not mSettingValue Then SetShownValue(trkExhaustPower.Value)
    End Sub

    ''' <summary>The power shown, in percent. Setting it only shows the value; Apply sends it.</summary>
    Public Property ExhaustPower As Integer
        Get
            Return CInt(nudExhaustPower.Value)
        End Get
        Set(value As Integer)
            SetShownValue(Math.Min(Math.Max(value, 0), 100))
        End Set
    End Property

    Private Sub SetShownValue(ByVal Value As Integer)
        mSettingValue = True
        nudExhaustPower.Value = Value
        trkExhaustPower.Value = Value
        mSettingValue = False
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Try
            DriverMgr.singleton.drv_temperature_controller.exhaust_power = ExhaustPower
        Catch ex As Exception
            MessageBox.Show("The exhaust power could not be set." & vbLf & ex.Message, "Cooling Control", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        RaiseEvent ExhaustPowerChanged(Me)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Hide()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The profiler keeps this window for the whole session; the close box hides it.
        If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.None Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnMove(e As EventArgs)
        MyBase.OnMove(e)
        If Visible Then RaiseEvent Moved(Me, Location)
    End Sub

End Class
