' Stands in for the maker's Velmerel.StudioControls library: the dialog that edits a region of
' interest by numbers (position and size in pixels, and angle).
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls

Namespace Velmerel.StudioControls

    Public Interface IEditROIdialog
        ''' <summary>The image size in pixels that the region is normalized to and must stay within.</summary>
        Property SizeLimit As Size
        Property AngleVisible As Boolean
        Property RegionOfInterest As NormalizedRectangleWithShape
        Function ShowDialog() As DialogResult
    End Interface

    ''' <summary>
    ''' Left, top, width and height in pixels of SizeLimit, and the angle when AngleVisible. OK
    ''' makes RegionOfInterest the edited region with the same shape and name.
    ''' </summary>
    Public Class EditROIdialog
        Inherits OkCancelDialog
        Implements IEditROIdialog

        Private ReadOnly nudLeft, nudTop, nudWidth, nudHeight, nudAngle As NumericUpDown
        Private ReadOnly lblAngle As System.Windows.Forms.Label
        Private mSizeLimit As New Size(1000, 1000)
        Private mRegion As NormalizedRectangleWithShape

        Public Sub New()
            Text = "Region Of Interest"
            ClientSize = New Size(240, 230)
            nudLeft = AddRow("Left", 16)
            nudTop = AddRow("Top", 46)
            nudWidth = AddRow("Width", 76)
            nudHeight = AddRow("Height", 106)
            nudAngle = AddRow("Angle (°)", 136)
            lblAngle = DirectCast(Controls(Controls.Count - 2), System.Windows.Forms.Label)
            nudAngle.Minimum = -180
            nudAngle.Maximum = 180
            nudAngle.DecimalPlaces = 1
            nudWidth.Minimum = 1
            nudHeight.Minimum = 1
        End Sub

        Private Function AddRow(ByVal Caption As String, ByVal Top As Integer) As NumericUpDown
            Controls.Add(New System.Windows.Forms.Label With {.Text = Caption, .Location = New Point(12, Top + 3), .Size = New Size(90, 20), .TextAlign = ContentAlignment.MiddleRight})
            Dim nud As New NumericUpDown With {.Location = New Point(108, Top), .Width = 100, .Maximum = Integer.MaxValue}
            Controls.Add(nud)
            Return nud
        End Function

        Public Property SizeLimit As Size Implements IEditROIdialog.SizeLimit
            Get
                Return mSizeLimit
            End Get
            Set(value As Size)
                mSizeLimit = value
                nudLeft.Maximum = Math.Max(0, value.Width - 1)
                nudTop.Maximum = Math.Max(0, value.Height - 1)
                nudWidth.Maximum = Math.Max(1, value.Width)
                nudHeight.Maximum = Math.Max(1, value.Height)
            End Set
        End Property

        Public Property AngleVisible As Boolean Implements IEditROIdialog.AngleVisible
            Get
                Return nudAngle.Visible
            End Get
            Set(value As Boolean)
                nudAngle.Visible = value
                lblAngle.Visible = value
            End Set
        End Property

        Public Property RegionOfInterest As NormalizedRectangleWithShape Implements IEditROIdialog.RegionOfInterest
            Get
                Return mRegion
            End Get
            Set(value As NormalizedRectangleWithShape)
                mRegion = value
                If value Is Nothing Then Return
                Dim r = value.AbsoluteRectangle(mSizeLimit)
                nudLeft.Value = Clamp(r.Left, nudLeft)
                nudTop.Value = Clamp(r.Top, nudTop)
                nudWidth.Value = Clamp(r.Width, nudWidth)
                nudHeight.Value = Clamp(r.Height, nudHeight)
                nudAngle.Value = Clamp(CDec(value.Angle), nudAngle)
            End Set
        End Property

        Private Shared Function Clamp(ByVal Value As Decimal, ByVal Box As NumericUpDown) As Decimal
            Return Math.Min(Math.Max(Value, Box.Minimum), Box.Maximum)
        End Function

        Private Function ShowEditDialog() As DialogResult Implements IEditROIdialog.ShowDialog
            Return ShowDialog()
        End Function

        Protected Overrides Sub OK_Button_Click(sender As Object, e As EventArgs)
            Dim r As New Rectangle(CInt(nudLeft.Value), CInt(nudTop.Value), CInt(nudWidth.Value), CInt(nudHeight.Value))
            If r.Right > mSizeLimit.Width OrElse r.Bottom > mSizeLimit.Height Then
                MessageBox.Show("The region must lie within the image (" & mSizeLimit.Width & " x " & mSizeLimit.Height & " pixels).", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            Dim angle = If(AngleVisible, CSng(nudAngle.Value), 0.0F)
            Dim edited As New NormalizedRectangleWithShape(New NormalizedRectangle(r, mSizeLimit, angle), mRegion.Shape)
            edited.Name = mRegion.Name
            mRegion = edited
            MyBase.OK_Button_Click(sender, e)
        End Sub
    End Class

End Namespace
