' Stand-in for the maker's VelmeRel.Utility splash screen (not served by any registry): a plain form
' showing the application, version, copyright and a status line; with a dialog border it is the
' About box and closes with its OK button.
Namespace VelmeRel.Utility

    Public Interface IfrmSplash
        Inherits IWin32Window
        Property Status As String
        Property Application As String
        Property Version As String
        Property StudioOrFrameworkLabelFormat As frmSplash.LabelFormatValue
        Property Copyright As String
        Property Icon As Icon
        Property TopMost As Boolean
        Property ShowInTaskbar As Boolean
        Sub Show()
        Sub Close()
        Function ShowDialog() As DialogResult
    End Interface

    Public Class frmSplash
        Inherits Form
        Implements IfrmSplash

        ''' <summary>Which product line the application is shown as part of.</summary>
        Public Enum LabelFormatValue
            Framework
            Studio
        End Enum

        Private ReadOnly lblApplication As New Label With {.Font = New Font("Arial", 20, FontStyle.Bold), .AutoSize = False, .Dock = DockStyle.Top, .Height = 48, .TextAlign = ContentAlignment.MiddleCenter}
        Private ReadOnly lblLabel As New Label With {.Font = New Font("Arial", 10, FontStyle.Italic), .Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
        Private ReadOnly lblVersion As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
        Private ReadOnly lblCopyright As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
        Private ReadOnly lblStatus As New Label With {.Dock = DockStyle.Bottom, .Height = 40, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 8, 0)}
        Private ReadOnly btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 80}
        Private mLabelFormat As LabelFormatValue

        Public Sub New(BorderStyle As FormBorderStyle)
            Me.New(BorderStyle, Nothing)
        End Sub

        ''' <summary>A splash (no border) or an About box (a dialog border) centred on Owner when given.</summary>
        Public Sub New(BorderStyle As FormBorderStyle, Owner As Form)
            FormBorderStyle = BorderStyle
            StartPosition = If(Owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
            Me.Owner = Owner
            ClientSize = New Size(460, 240)
            BackColor = Color.White
            MaximizeBox = False
            MinimizeBox = False
            Text = "About"
            Controls.Add(lblStatus)
            Controls.Add(lblCopyright)
            Controls.Add(lblVersion)
            Controls.Add(lblLabel)
            Controls.Add(lblApplication)
            If BorderStyle <> FormBorderStyle.None Then
                btnOK.Location = New Point(ClientSize.Width - btnOK.Width - 12, ClientSize.Height - btnOK.Height - 8)
                btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
                Controls.Add(btnOK)
                btnOK.BringToFront()
                AcceptButton = btnOK
                CancelButton = btnOK
            End If
            StudioOrFrameworkLabelFormat = LabelFormatValue.Framework
        End Sub

        ''' <summary>The status line; settable from any thread, shown at once.</summary>
        Public Property Status As String Implements IfrmSplash.Status
            Get
                Return lblStatus.Text
            End Get
            Set(value As String)
                If InvokeRequired Then
                    Invoke(Sub() Status = value)
                    Return
                End If
                lblStatus.Text = value
                lblStatus.Refresh()
            End Set
        End Property

        Public Property Application As String Implements IfrmSplash.Application
            Get
                Return lblApplication.Text
            End Get
            Set(value As String)
                lblApplication.Text = value
                Text = "About " & value
            End Set
        End Property

        Public Property Version As String Implements IfrmSplash.Version
            Get
                Return lblVersion.Text
            End Get
            Set(value As String)
                lblVersion.Text = value
            End Set
        End Property

        Public Property Copyright As String Implements IfrmSplash.Copyright
            Get
                Return lblCopyright.Text
            End Get
            Set(value As String)
                lblCopyright.Text = value
            End Set
        End Property

        Public Property StudioOrFrameworkLabelFormat As LabelFormatValue Implements IfrmSplash.StudioOrFrameworkLabelFormat
            Get
                Return mLabelFormat
            End Get
            Set(value As LabelFormatValue)
                mLabelFormat = value
                lblLabel.Text = If(value = LabelFormatValue.Studio, "VelmeRel Studio", "Built on the VelmeRel Framework")
            End Set
        End Property

        Public Overloads Property Icon As Icon Implements IfrmSplash.Icon
            Get
                Return MyBase.Icon
            End Get
            Set(value As Icon)
                MyBase.Icon = value
            End Set
        End Property

        Public Overloads Property TopMost As Boolean Implements IfrmSplash.TopMost
            Get
                Return MyBase.TopMost
            End Get
            Set(value As Boolean)
                MyBase.TopMost = value
            End Set
        End Property

        Public Overloads Property ShowInTaskbar As Boolean Implements IfrmSplash.ShowInTaskbar
            Get
                Return MyBase.ShowInTaskbar
            End Get
            Set(value As Boolean)
                MyBase.ShowInTaskbar = value
            End Set
        End Property

        Public Overloads Sub Show() Implements IfrmSplash.Show
            MyBase.Show()
            Refresh()
        End Sub

        ''' <summary>Closes the form; callable from any thread.</summary>
        Public Overloads Sub Close() Implements IfrmSplash.Close
            If InvokeRequired Then
                Invoke(Sub() Close())
                Return
            End If
            MyBase.Close()
        End Sub

        Public Overloads Function ShowDialog() As DialogResult Implements IfrmSplash.ShowDialog
            Return MyBase.ShowDialog(Owner)
        End Function
    End Class

End Namespace
