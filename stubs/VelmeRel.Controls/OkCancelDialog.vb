' Stands in for the maker's VelmeRel.Controls library: the OK/Cancel and OK-only base dialogs that
' the program's dialogs inherit, and the numerical input dialog built on them.
Namespace VelmeRel.Controls

    ''' <summary>
    ''' Fixed dialog with OK and Cancel in TableLayoutPanel1 at the bottom right. The panel is
    ''' anchored there, so a derived form can change ClientSize and the buttons follow.
    ''' </summary>
    Public Class OkCancelDialog
        Inherits Form

        Protected TableLayoutPanel1 As TableLayoutPanel
        Protected OK_Button As Button
        Protected Cancel_Button As Button

        Public Sub New()
            Me.New(True)
        End Sub

        Friend Sub New(ByVal WithCancel As Boolean)
            TableLayoutPanel1 = New TableLayoutPanel With {.RowCount = 1, .ColumnCount = If(WithCancel, 2, 1)}
            TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            OK_Button = New Button With {.Text = "OK", .Size = New Size(67, 23), .Anchor = AnchorStyles.None}
            TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            TableLayoutPanel1.Controls.Add(OK_Button, 0, 0)
            If WithCancel Then
                Cancel_Button = New Button With {.Text = "Cancel", .Size = New Size(67, 23), .Anchor = AnchorStyles.None}
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
                TableLayoutPanel1.Controls.Add(Cancel_Button, 1, 0)
                AddHandler Cancel_Button.Click, AddressOf Cancel_Button_Click
                CancelButton = Cancel_Button
            End If
            AddHandler OK_Button.Click, AddressOf OK_Button_Click
            AcceptButton = OK_Button
            TableLayoutPanel1.Size = New Size(If(WithCancel, 146, 73), 29)

            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(400, 260)
            TableLayoutPanel1.Location = New Point(ClientSize.Width - TableLayoutPanel1.Width - 11, ClientSize.Height - TableLayoutPanel1.Height - 11)
            TableLayoutPanel1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Controls.Add(TableLayoutPanel1)
        End Sub

        Protected Overridable Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.OK
            Close()
        End Sub

        Protected Overridable Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Cancel
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Like OkCancelDialog with the OK button only; closing the window returns Cancel.
    ''' </summary>
    Public Class OkDialog
        Inherits OkCancelDialog

        Public Sub New()
            MyBase.New(False)
        End Sub
    End Class

    Public Interface INumericalInputDialog
        Property Minimum As Decimal
        Property Maximum As Decimal
        Property DecimalPlaces As Integer
        Property Value As Decimal
        Property Title As String
        Property Label As String
        Function ShowDialog() As DialogResult
    End Interface

    ''' <summary>
    ''' One caption and one number box, centred above the OK/Cancel buttons.
    ''' </summary>
    Public Class NumericalInputDialog
        Inherits OkCancelDialog
        Implements INumericalInputDialog

        Protected nudNumericalInput As NumericUpDown
        Protected lblLabel As System.Windows.Forms.Label

        Public Sub New()
            ClientSize = New Size(280, 130)
            lblLabel = New System.Windows.Forms.Label With {.AutoSize = True, .Location = New Point(20, 20)}
            Controls.Add(lblLabel)
            nudNumericalInput = New NumericUpDown With {.Width = 90, .TextAlign = HorizontalAlignment.Right}
            nudNumericalInput.Location = New Point((ClientSize.Width - nudNumericalInput.Width) \ 2, 44)
            Controls.Add(nudNumericalInput)
        End Sub

        Public Property Minimum As Decimal Implements INumericalInputDialog.Minimum
            Get
                Return nudNumericalInput.Minimum
            End Get
            Set(value As Decimal)
                nudNumericalInput.Minimum = value
            End Set
        End Property

        Public Property Maximum As Decimal Implements INumericalInputDialog.Maximum
            Get
                Return nudNumericalInput.Maximum
            End Get
            Set(value As Decimal)
                nudNumericalInput.Maximum = value
            End Set
        End Property

        Public Property DecimalPlaces As Integer Implements INumericalInputDialog.DecimalPlaces
            Get
                Return nudNumericalInput.DecimalPlaces
            End Get
            Set(value As Integer)
                nudNumericalInput.DecimalPlaces = value
                nudNumericalInput.Increment = CDec(Math.Pow(10, -value))
            End Set
        End Property

        ''' <summary>A value outside Minimum..Maximum is brought to the nearest limit.</summary>
        Public Property Value As Decimal Implements INumericalInputDialog.Value
            Get
                Return nudNumericalInput.Value
            End Get
            Set(value As Decimal)
                nudNumericalInput.Value = Math.Min(Math.Max(value, nudNumericalInput.Minimum), nudNumericalInput.Maximum)
            End Set
        End Property

        Public Property Title As String Implements INumericalInputDialog.Title
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property

        Public Property Label As String Implements INumericalInputDialog.Label
            Get
                Return lblLabel.Text
            End Get
            Set(value As String)
                lblLabel.Text = value
                lblLabel.Left = Math.Max(4, (ClientSize.Width - lblLabel.PreferredWidth) \ 2)
            End Set
        End Property

        Private Function ShowNumericalInputDialog() As DialogResult Implements INumericalInputDialog.ShowDialog
            Return ShowDialog()
        End Function
    End Class

End Namespace
