''' <summary>
''' Modal homing progress window started from the running program (Home menu item, PLC reset): a
''' status line above an Abort button. Abort, or Esc, raises AbortHomeClick; the owner hides the
''' window when homing completes or is aborted, and hiding it ends ShowDialog.
''' </summary>
Public Class frmHomeDialog
    Inherits System.Windows.Forms.Form

    Public Event AbortHomeClick(ByVal sender As Object, ByVal e As System.EventArgs)

    Private lblStatus As Label
    Private pbHoming As ProgressBar
    Private btnAbort As Button

    Public Sub New()
        Me.Text = "Homing"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' Without a close box the window goes away only through the owner's Hide.
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(380, 118)

        lblStatus = New Label With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(356, 34), .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblStatus)

        pbHoming = New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Location = New Point(12, lblStatus.Bottom + 6), .Size = New Size(356, 14)}
        Me.Controls.Add(pbHoming)

        btnAbort = New Button With {.Text = "Abort", .Size = New Size(75, 23)}
        btnAbort.Location = New Point((Me.ClientSize.Width - btnAbort.Width) \ 2, pbHoming.Bottom + 16)
        AddHandler btnAbort.Click, AddressOf btnAbort_Click
        Me.Controls.Add(btnAbort)
        ' Esc clicks Abort. The button closes nothing itself: the AbortHomeClick handler decides.
        Me.CancelButton = btnAbort
        btnAbort.DialogResult = DialogResult.None
    End Sub

    Public Property StatusText() As String
        Get
            Return lblStatus.Text
        End Get
        Set(ByVal value As String)
            lblStatus.Text = value
        End Set
    End Property

    Private Sub btnAbort_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent AbortHomeClick(Me, e)
    End Sub

End Class
