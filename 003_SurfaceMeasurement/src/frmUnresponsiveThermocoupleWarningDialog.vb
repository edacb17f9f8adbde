' Shows a modal warning that lets the operator continue or stop the running profile, and resolves
' itself from engine events. ShowDialog resets the countdown, resizes the text and subscribes five
' engine events before blocking. The OK and Cancel overrides unsubscribe those events before
' closing, and every automatic outcome goes through these overrides. Each engine event is passed
' to the dialog's thread with Invoke before a handler touches the form. A profile step lowers the
' countdown and cancels at zero, a profile stop cancels, and a cleared warning, or one without the
' sensor codes, continues.
Option Explicit On
Option Strict On
Imports VelmeRel
Imports VelmeRel.Controls

Public Class frmUnresponsiveThermocoupleWarningDialog
    Inherits OkCancelDialog

    Private lblInfo As Label
    ''' <summary>
    ''' The constructor's text also uses this value, so a change made through InitialCountdownTime
    ''' shows only once ShowDialog rebuilds the text.
    ''' </summary>
    Private mInitialCountdownTime As Integer = 25
    Private mRemainingTime As Integer

    Public Sub New()
        Dim myPic As New PictureBox
        myPic.Image = System.Drawing.SystemIcons.Exclamation.ToBitmap
        myPic.SizeMode = PictureBoxSizeMode.AutoSize
        myPic.Location = New Drawing.Point(18, 20)
        Me.Controls.Add(myPic)

        lblInfo = New Label
        lblInfo.Text = "Acknowledge this warning within the next " & mInitialCountdownTime & " seconds to continue running the profile."
        ' The label is measured here from the text built with the initial countdown, and again
        ' when the dialog is shown; the client size below is derived from that measurement.
        Using g As System.Drawing.Graphics = lblInfo.CreateGraphics
            lblInfo.Size = VelmeRel.Utility.StringExtensions.Measure(lblInfo.Text, lblInfo.Font, g).ToSize
        End Using
        Me.Controls.Add(lblInfo)

        ' Width is the icon plus a 6-pixel gap, the label and a 30-pixel margin; height leaves 64
        ' pixels below the icon.
        ClientSize = New System.Drawing.Size(myPic.Width + 6 + lblInfo.Width + 30, myPic.Bottom + 64)
        ' Centres the label on the icon: for an icon at top 20 and 32 pixels high with a 13-pixel
        ' label, 36 - 6.5 + 1 = 30.5, which CInt rounds to 30.
        lblInfo.Location = New Drawing.Point(myPic.Right + 6, CInt((myPic.Top + myPic.Height / 2) - lblInfo.Height / 2 + 1))
        Me.Text = "Unresponsive Thermocouple Warning"
        Cancel_Button.Text = "Stop"
        OK_Button.Text = "Continue"
    End Sub

    Public Property InitialCountdownTime As Integer
        Get
            Return mInitialCountdownTime
        End Get
        Set(ByVal value As Integer)
            ' Values below 5 are refused; the value is copied into the countdown only by the next
            ' ShowDialog.
            If value < 5 Then
                Throw New Exception("InitialCountdownTime cannot be less than 5.")
            End If
            mInitialCountdownTime = value
        End Set
    End Property

    Public ReadOnly Property RemainingTime As Integer
        Get
            Return mRemainingTime
        End Get
    End Property

    ''' <summary>
    ''' Shadows, not Overrides: when called through an OkCancelDialog or Form reference, the
    ''' countdown is not reset and no engine handlers are attached.
    ''' </summary>
    Public Shadows Function ShowDialog() As DialogResult
        mRemainingTime = mInitialCountdownTime
        lblInfo.Text = "Acknowledge this warning within the next " & mRemainingTime & " seconds to continue running the profile."
        Using g As System.Drawing.Graphics = lblInfo.CreateGraphics
            lblInfo.Size = VelmeRel.Utility.StringExtensions.Measure(lblInfo.Text, lblInfo.Font, g).ToSize
        End Using
        ' Only the width follows the re-measured label; the height set in the constructor is kept.
        ClientSize = New System.Drawing.Size(lblInfo.Right + 12, ClientSize.Height)
        ' Handlers are attached before MyBase.ShowDialog, which blocks until the dialog closes.
        AddHandler Engine.EventMgr.singleton.PROFILE_ERROR, AddressOf ThermalProfiler_ERROR
        AddHandler Engine.EventMgr.singleton.PROFILE_STEP, AddressOf ThermalProfiler_STEP
        AddHandler Engine.EventMgr.singleton.PROFILE_STOP, AddressOf ThermalProfiler_STOP
        AddHandler Engine.EventMgr.singleton.WARNING, AddressOf Engine_WARNING
        AddHandler Engine.EventMgr.singleton.WARNING_CLEAR, AddressOf Engine_WARNING_CLEAR
        Return MyBase.ShowDialog
    End Function

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Unsubscribing first stops further engine events from reaching a closed dialog; this also
        ' runs for the automatic outcomes that call these overrides.
        RemoveEventHandlers()
        MyBase.OK_Button_Click(sender, e)
    End Sub
    Protected Overrides Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RemoveEventHandlers()
        MyBase.Cancel_Button_Click(sender, e)
    End Sub
    Private Sub RemoveEventHandlers()
        RemoveHandler Engine.EventMgr.singleton.PROFILE_ERROR, AddressOf ThermalProfiler_ERROR
        RemoveHandler Engine.EventMgr.singleton.PROFILE_STEP, AddressOf ThermalProfiler_STEP
        RemoveHandler Engine.EventMgr.singleton.PROFILE_STOP, AddressOf ThermalProfiler_STOP
        RemoveHandler Engine.EventMgr.singleton.WARNING, AddressOf Engine_WARNING
        RemoveHandler Engine.EventMgr.singleton.WARNING_CLEAR, AddressOf Engine_WARNING_CLEAR
    End Sub

    Private Sub ThermalProfiler_ERROR(ByVal e As Engine.EventProfileError)
        ' Invoke runs the handler on the thread that owns the form and waits for it to finish.
        Invoke(New Engine.EventMgr.PROFILE_ERROR_delegate(AddressOf ThermalProfiler_ERROR_Handler), New Object() {e})
    End Sub

    Private Sub ThermalProfiler_ERROR_Handler(ByVal e As Engine.EventProfileError)
        ' do nothing at this point
    End Sub

    Private Sub ThermalProfiler_STEP(ByVal e As Engine.EventProfileStep)
        Invoke(New Engine.EventMgr.PROFILE_STEP_delegate(AddressOf ThermalProfiler_STEP_Handler), New Object() {e})
    End Sub

    Private Sub ThermalProfiler_STEP_Handler(ByVal e As Engine.EventProfileStep)
        ' One count is taken per PROFILE_STEP event; the label is not re-measured, so it keeps the
        ' size set by ShowDialog.
        mRemainingTime -= 1
        lblInfo.Text = "Acknowledge this warning within the next " & mRemainingTime & " seconds to continue running the profile."
        ' At zero or below, the dialog acts as if Stop were pressed.
        If mRemainingTime <= 0 Then Cancel_Button_Click(New Object, New EventArgs)
    End Sub

    Private Sub ThermalProfiler_STOP(ByVal e As Engine.EventProfileStop)
        ' A stop is forwarded only while the form is shown.
        If Me.Visible Then
            Invoke(New Engine.EventMgr.PROFILE_STOP_delegate(AddressOf ThermalProfiler_STOP_Handler), New Object() {e})
        End If
    End Sub

    Private Sub ThermalProfiler_STOP_Handler(ByVal e As Engine.EventProfileStop)
        Cancel_Button_Click(New Object, New EventArgs)
    End Sub

    Private Sub Engine_WARNING(ByVal e As Engine.EventWarning)
        Select Case Engine.AnalysisEngine.singleton.BasePlatform
            ' Warnings are acted on only for these four equipment values; for any other platform
            ' the WARNING event is ignored.
            Case CType(5, Engine.AnalysisEngine.Equipment_t), CType(6, Engine.AnalysisEngine.Equipment_t), CType(9, Engine.AnalysisEngine.Equipment_t), CType(10, Engine.AnalysisEngine.Equipment_t)
                Invoke(New Engine.EventMgr.WARNING_delegate(AddressOf Engine_WARNING_Handler), New Object() {e})
        End Select
    End Sub

    Private Sub Engine_WARNING_Handler(ByVal e As Engine.EventWarning)
        ' If the warning lists neither an unresponsive temperature sensor nor a heating board over
        ' temperature, the condition is treated as gone and the profile continues; if either code
        ' is present, the dialog stays open.
        If Not e.Messages.Where(Function(x) x.Code = Engine.DriverMessage.MESSAGE_t.unresponsive_temp_sensor).Any _
                AndAlso Not e.Messages.Where(Function(x) x.Code = Engine.DriverMessage.MESSAGE_t.heating_board_over_temperature).Any Then
            OK_Button_Click(New Object, New EventArgs)
        End If
    End Sub

    Private Sub Engine_WARNING_CLEAR(ByVal e As Engine.EventNoData)
        Invoke(New Engine.EventMgr.WARNING_CLEAR_delegate(AddressOf Engine_WARNING_CLEAR_Handler), New Object() {e})
    End Sub

    Private Sub Engine_WARNING_CLEAR_Handler(ByVal e As Engine.EventNoData)
        ' A cleared warning continues the profile as if Continue were pressed.
        OK_Button_Click(New Object, New System.EventArgs)
    End Sub

End Class
