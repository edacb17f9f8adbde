Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Utility

''' <summary>
''' Asks for a new grating's serial number and line frequency. The DAQ fringe height and the fringe
''' value start at the theoretical default, the grating pitch (45 degree illumination, normal
''' viewing), until they are calibrated. The grating is defined by its serial number, and the
''' caller refuses a serial number that already exists.
''' </summary>
Public Class frmAddGrating
    Inherits OkCancelDialog

    Private txtSerialNumber As TextBox
    Private nudLineFrequency As NumericUpDown
    Private lblTheoretical As Label
    Private mAddedGrating As Grating

    Public Sub New()
        Me.Text = "Add Grating"
        Me.ClientSize = New Size(340, 150)

        Me.Controls.Add(New Label With {.Text = "Serial Number", .AutoSize = True, .Location = New Point(16, 19)})
        txtSerialNumber = New TextBox With {.Location = New Point(150, 16), .Width = 170}
        Me.Controls.Add(txtSerialNumber)

        Me.Controls.Add(New Label With {.Text = "Line Frequency (lpi)", .AutoSize = True, .Location = New Point(16, 49)})
        nudLineFrequency = New NumericUpDown With {.Location = New Point(150, 46), .Width = 90, .Minimum = 1, .Maximum = 2000, .Value = 100}
        AddHandler nudLineFrequency.ValueChanged, AddressOf nudLineFrequency_ValueChanged
        Me.Controls.Add(nudLineFrequency)

        lblTheoretical = New Label With {.AutoSize = True, .Location = New Point(16, 80)}
        Me.Controls.Add(lblTheoretical)
        nudLineFrequency_ValueChanged(Nothing, EventArgs.Empty)
        Me.ActiveControl = txtSerialNumber
    End Sub

    ''' <summary>The grating entered, once the dialog closed with OK; Nothing before.</summary>
    Public ReadOnly Property AddedGrating() As Grating
        Get
            Return mAddedGrating
        End Get
    End Property

    ''' <summary>The pitch in mils: 1000 mils per inch over the lines per inch.</summary>
    Private ReadOnly Property PitchMils() As Single
        Get
            Return CSng(1000 / nudLineFrequency.Value)
        End Get
    End Property

    Private Sub nudLineFrequency_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        lblTheoretical.Text = "DAQ Fringe Height and Fringe Value: " & PitchMils.ToString("F3") & " mils (theoretical)"
    End Sub

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim serial As String = txtSerialNumber.Text.Trim()
        If serial.Length = 0 Then
            MessageBox.Show("Enter the grating's serial number.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtSerialNumber.Focus()
            Return
        End If

        Dim g As New Grating
        g.SerialNumber = serial
        g.DefinedBy = Grating.GratingDefinition.bySerialNum
        g.LineFrequency = New Single_w_unit(CSng(nudLineFrequency.Value), units.length.none())
        g.Pitch = New Single_w_length(PitchMils, units.length.mil())
        g.FringeHeight = New Single_w_length(PitchMils, units.length.mil())
        g.FringeValue = New Single_w_length(PitchMils, units.length.mil())
        mAddedGrating = g

        MyBase.OK_Button_Click(sender, e)
    End Sub

End Class
