' Stands in for the maker's VelmeRel.Controls library: the orientation picker (pin 1 location,
' measured side, interface location, and whether the choice applies to all regions).
Imports VelmeRel.Algorithms

Namespace VelmeRel.Controls

    ''' <summary>
    ''' Three drop-down lists and a check box on a panel (Control). The lists offer every value of
    ''' the XYOrientation enums.
    ''' </summary>
    Public Class OrientationControl
        Private ReadOnly mPanel As New Panel With {.Size = New Size(300, 150)}
        Private ReadOnly cmbPin1 As ComboBox = AddRow("Pin 1 Location", 16, GetType(XYOrientation.Pin1Location_t))
        Private ReadOnly cmbSide As ComboBox = AddRow("Measured Side", 48, GetType(XYOrientation.MeasuredSide_t))
        Private ReadOnly cmbInterface As ComboBox = AddRow("Interface Location", 80, GetType(XYOrientation.InterfaceLocation_t))
        Private ReadOnly chkAllRegions As New CheckBox With {.Text = "Apply to all regions", .AutoSize = True, .Location = New Point(124, 114)}

        Public Sub New()
            mPanel.Controls.Add(chkAllRegions)
        End Sub

        Private Function AddRow(ByVal Caption As String, ByVal Top As Integer, ByVal EnumType As Type) As ComboBox
            mPanel.Controls.Add(New System.Windows.Forms.Label With {.Text = Caption, .Location = New Point(8, Top + 3), .Size = New Size(112, 20), .TextAlign = ContentAlignment.MiddleRight})
            Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(124, Top), .Width = 160}
            For Each v In [Enum].GetValues(EnumType)
                cmb.Items.Add(v)
            Next
            If cmb.Items.Count > 0 Then cmb.SelectedIndex = 0
            mPanel.Controls.Add(cmb)
            Return cmb
        End Function

        Public ReadOnly Property Control As Panel
            Get
                Return mPanel
            End Get
        End Property

        Public Property Pin1Location As XYOrientation.Pin1Location_t
            Get
                Return DirectCast(cmbPin1.SelectedItem, XYOrientation.Pin1Location_t)
            End Get
            Set(value As XYOrientation.Pin1Location_t)
                cmbPin1.SelectedItem = value
            End Set
        End Property

        Public Property MeasuredSide As XYOrientation.MeasuredSide_t
            Get
                Return DirectCast(cmbSide.SelectedItem, XYOrientation.MeasuredSide_t)
            End Get
            Set(value As XYOrientation.MeasuredSide_t)
                cmbSide.SelectedItem = value
            End Set
        End Property

        Public Property InterfaceLocation As XYOrientation.InterfaceLocation_t
            Get
                Return DirectCast(cmbInterface.SelectedItem, XYOrientation.InterfaceLocation_t)
            End Get
            Set(value As XYOrientation.InterfaceLocation_t)
                cmbInterface.SelectedItem = value
            End Set
        End Property

        Public Property AllRegions As Boolean
            Get
                Return chkAllRegions.Checked
            End Get
            Set(value As Boolean)
                chkAllRegions.Checked = value
            End Set
        End Property
    End Class

End Namespace
