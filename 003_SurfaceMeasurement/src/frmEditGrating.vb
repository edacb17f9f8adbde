Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Utility

''' <summary>
''' Edits a copy of a grating: its DAQ fringe height and fringe value, and whether it keeps its
''' compensation surface. Grating returns the edited copy; the grating given is left as it was.
''' </summary>
Public Class frmEditGrating
    Inherits OkCancelDialog

    Private lblGrating As Label
    Private nudFringeHeight As NumericUpDown
    Private nudFringeValue As NumericUpDown
    Private chkCompensationSurface As CheckBox
    ''' <summary>
    ''' The grating being edited: set by the Grating setter and updated by OK only.
    ''' </summary>
    Private mGrating As Grating

    Public Sub New()
        Me.Text = "Edit Grating"
        Me.ClientSize = New Size(340, 180)

        lblGrating = New Label With {.AutoSize = True, .Location = New Point(16, 14)}
        Me.Controls.Add(lblGrating)

        Me.Controls.Add(New Label With {.Text = "DAQ Fringe Height (mils)", .AutoSize = True, .Location = New Point(16, 47)})
        ' Four decimals from 0.0001 to 10000 mils, stepping 0.01; nudFringeValue below uses the
        ' same range.
        nudFringeHeight = New NumericUpDown With {.Location = New Point(180, 44), .Width = 100, .DecimalPlaces = 4, .Minimum = 0.0001D, .Maximum = 10000, .Increment = 0.01D}
        Me.Controls.Add(nudFringeHeight)

        Me.Controls.Add(New Label With {.Text = "Fringe Value (mils)", .AutoSize = True, .Location = New Point(16, 77)})
        nudFringeValue = New NumericUpDown With {.Location = New Point(180, 74), .Width = 100, .DecimalPlaces = 4, .Minimum = 0.0001D, .Maximum = 10000, .Increment = 0.01D}
        Me.Controls.Add(nudFringeValue)

        chkCompensationSurface = New CheckBox With {.Text = "Compensation surface", .AutoSize = True, .Location = New Point(16, 106)}
        Me.Controls.Add(chkCompensationSurface)
    End Sub

    Public Property Grating() As Grating
        Get
            Return mGrating
        End Get
        Set(ByVal value As Grating)
            ' The edits go into this new Grating built from value, and the getter returns it.
            mGrating = New Grating(value)
            lblGrating.Text = "S/N " & mGrating.SerialNumber & ",  " & mGrating.LineFrequency.val.ToString() & " lpi"
            ' The stored height is converted to mils and clamped before assignment, since an
            ' out-of-range Value throws: 0 shows as 0.0001 and 20000 shows as 10000.
            nudFringeHeight.Value = ClampToBox(nudFringeHeight, mGrating.FringeHeight.val_as(units.length.mil()))
            nudFringeValue.Value = ClampToBox(nudFringeValue, mGrating.FringeValue.val_as(units.length.mil()))
            ' Only a grating that has a compensation surface can drop it; none can be added here.
            chkCompensationSurface.Checked = mGrating.CompensationSurface IsNot Nothing
            ' A grating without a compensation surface gets an unchecked, disabled box.
            chkCompensationSurface.Enabled = chkCompensationSurface.Checked
        End Set
    End Property

    Private Shared Function ClampToBox(ByVal Box As NumericUpDown, ByVal Value As Single) As Decimal
        Return Math.Min(Math.Max(CDec(Value), Box.Minimum), Box.Maximum)
    End Function

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Values are written back only on OK and in mils; on Cancel the values loaded by the
        ' setter stay in mGrating.
        mGrating.FringeHeight = New Single_w_length(CSng(nudFringeHeight.Value), units.length.mil())
        mGrating.FringeValue = New Single_w_length(CSng(nudFringeValue.Value), units.length.mil())
        ' Unchecking removes the surface; leaving the box checked keeps the existing one.
        If Not chkCompensationSurface.Checked Then mGrating.CompensationSurface = Nothing
        ' The base handler runs last, after the edits are stored.
        MyBase.OK_Button_Click(sender, e)
    End Sub

End Class
