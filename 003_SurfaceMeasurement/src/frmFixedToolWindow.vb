''' <summary>
''' Base for tool windows with a fixed border and manual placement. A user close hides the window
''' instead of disposing it.
''' </summary>
Public Class frmFixedToolWindow
  Inherits Form

  Public Sub New()

    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.StartPosition = FormStartPosition.Manual
  End Sub

  Private Sub frmMotionControl_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    ' Only closes started by the user are cancelled; closes from code or shutdown still dispose
    ' the form.
    If (e.CloseReason = CloseReason.UserClosing) Then
      e.Cancel = True
      Me.Hide()
    End If
  End Sub

  Private Sub frmMotionControl_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
    ' Any maximize is undone as soon as the window activates.
    If Me.WindowState = FormWindowState.Maximized Then Me.WindowState = FormWindowState.Normal
  End Sub

  Protected Overrides Sub WndProc(ByRef m As Message)
    'All this code just prevents a form dialog from being activated by clicking on it.  This would happen when a maximized
    'form launched a non-maximized, non-resizable (form border style = fixed single), fixed location dialog.  If the dialog
    'was not clicked on, it would take over the entire screen and lock the mouse cursor to it.

    Const WM_MOUSEACTIVATE As Integer = &H21
    Const WM_NCLBUTTONDBLCLK As Integer = &HA3
    Const HTCAPTION As Integer = 2

    Select Case m.Msg
      Case WM_MOUSEACTIVATE
        If Me.Focused = False Then Me.Focus()
        Exit Select
      Case WM_NCLBUTTONDBLCLK
        ' Intercept double clicks on the title bar
        If m.WParam.ToInt32() = HTCAPTION Then
          ' Skipping the base call swallows the caption double-click.
          Return
        End If
        Exit Select
    End Select
    MyBase.WndProc(m)
  End Sub
End Class
