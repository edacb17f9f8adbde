' Hosts one OrientationControl in an OkCancelDialog, sizing the client area from the control's
' size (45 pixels taller) and exposing the control so callers can read or set it.
Imports Velmerel.StudioControls
Imports VelmeRel.Controls

Public Class frmOrientationDialog
  Inherits OkCancelDialog

  Private mOrientationControl As OrientationControl

  Public Sub New()

    mOrientationControl = New OrientationControl
    Me.Controls.Add(mOrientationControl.Control)

    Me.ClientSize = New Size(mOrientationControl.Control.Width, mOrientationControl.Control.Height + 45)
    Me.Text = "Orientation"

  End Sub

  Public ReadOnly Property Orientation() As OrientationControl
    Get
      Return mOrientationControl
    End Get
  End Property

End Class
