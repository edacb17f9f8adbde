' Shows a WaferIndicator in a fixed-border dialog whose square client area and indicator share one
' integer size.
Imports Velmerel.StudioControls

Public Class frmWaferIndicator
    Inherits Form

    Private mWaferIndicator As WaferIndicator

    Public Sub New(ByVal Configuration As WaferIndicator.ConfigurationValue)
        ' Created before Me.Size is set below, because the Size setter also resizes this control.
        mWaferIndicator = New WaferIndicator(Configuration)

        Me.Text = "Wafer Inspection"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        ' Goes through the shadowed integer Size, giving a 300 by 300 client area.
        Me.Size = 300

        Me.Controls.Add(mWaferIndicator)
    End Sub

    ''' <summary>
    ''' Gets/Sets the form and WaferIndicator size.  Form will be square in shape.
    ''' </summary>
    Public Shadows Property Size As Integer
        Get
            Return Me.ClientSize.Width
        End Get
        Set(ByVal value As Integer)
            ' Sizes below 50 are refused; the value becomes both client width and height, and the
            ' getter reads the width back.
            If value < 50 Then Throw New Exception("Minimum Size is 50.")
            Me.ClientSize = New System.Drawing.Size(value, value)
            mWaferIndicator.Size = value
        End Set
    End Property

    Public ReadOnly Property WaferIndicator As WaferIndicator
        Get
            Return mWaferIndicator
        End Get
    End Property

End Class
