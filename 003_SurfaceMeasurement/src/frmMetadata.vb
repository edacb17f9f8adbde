Imports Velmerel.StudioControls

''' <summary>
''' Tool window that hosts the advanced MetadataSettings panel. Closing only hides it, so the same
''' settings instance lasts as long as the form.
''' </summary>
Public Class frmMetadata
    Inherits Form

  Private mMetadataSettings As MetadataSettings

  Public Sub New()

    StartPosition = FormStartPosition.Manual
    FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.Text = "Global Metadata"

    mMetadataSettings = New MetadataSettings()

    Dim panel = mMetadataSettings.Panel(MetadataSettings.LayoutValue.Advanced)
    Me.Controls.Add(panel)
    ' Client area matches the panel exactly, so the panel fills the window with no margin.
    Me.ClientSize = New Size(panel.Size.Width, panel.Size.Height)

  End Sub

  Public ReadOnly Property MetadataSettings As MetadataSettings
    Get
      Return mMetadataSettings
    End Get
  End Property

  Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    'this form should never be closed, just hidden from view if necessary
    e.Cancel = True
    Me.Hide()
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
        ' Focus is forced here, and the message still reaches the base handler below.
        If Not Me.Focused Then Me.Focus()
        Exit Select
      Case WM_NCLBUTTONDBLCLK
        ' Intercept double clicks on the title bar
        If m.WParam.ToInt32() = HTCAPTION Then
          ' Returning without calling the base swallows the double-click, so the caption cannot
          ' maximize or restore the window.
          Return
        End If
        Exit Select
    End Select
    MyBase.WndProc(m)
  End Sub
End Class
