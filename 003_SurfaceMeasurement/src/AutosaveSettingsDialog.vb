Imports VelmeRel.Controls

''' <summary>
''' OK/Cancel dialog around an AutosaveSettings panel for on-demand acquisitions, with an
''' "autosave on" check box that enables the panel. The caller configures AutosaveSettings between
''' New and ShowDialog, so the panel is laid out when the dialog loads. OK validates the settings
''' only while autosave is on.
''' </summary>
Public Class AutosaveSettingsDialog
    Inherits OkCancelDialog

    Private mAutosaveSettings As Global.SurfaceMeasurement.AutosaveSettings
    Private chkAutosaveEnabled As CheckBox
    Private pnlAutosaveSettings As Panel

    Public Sub New()
        Me.Text = "Autosave Settings"
        mAutosaveSettings = New Global.SurfaceMeasurement.AutosaveSettings

        chkAutosaveEnabled = New CheckBox With {.Text = "Autosave On-Demand Acquisitions", .AutoSize = True, .Location = New Point(14, 12)}
        AddHandler chkAutosaveEnabled.CheckedChanged, AddressOf chkAutosaveEnabled_CheckedChanged
        Me.Controls.Add(chkAutosaveEnabled)
    End Sub

    Public ReadOnly Property AutosaveSettings() As Global.SurfaceMeasurement.AutosaveSettings
        Get
            Return mAutosaveSettings
        End Get
    End Property

    Public Property AutosaveEnabled() As Boolean
        Get
            Return chkAutosaveEnabled.Checked
        End Get
        Set(ByVal value As Boolean)
            chkAutosaveEnabled.Checked = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        pnlAutosaveSettings = mAutosaveSettings.Panel(Global.SurfaceMeasurement.AutosaveSettings.LayoutValue.GroupboxOnPanel)
        pnlAutosaveSettings.Location = New Point(12, chkAutosaveEnabled.Bottom + 8)
        pnlAutosaveSettings.Enabled = chkAutosaveEnabled.Checked
        Me.Controls.Add(pnlAutosaveSettings)
        Me.ClientSize = New Size(Math.Max(pnlAutosaveSettings.Right + 12, chkAutosaveEnabled.Right + 12), pnlAutosaveSettings.Bottom + TableLayoutPanel1.Height + 24)
        MyBase.OnLoad(e)
    End Sub

    Private Sub chkAutosaveEnabled_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If pnlAutosaveSettings IsNot Nothing Then pnlAutosaveSettings.Enabled = chkAutosaveEnabled.Checked
    End Sub

    ''' <summary>
    ''' A template that could overwrite existing files may still be accepted; every other failed
    ''' check keeps the dialog open with the settings' own message.
    ''' </summary>
    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        If chkAutosaveEnabled.Checked Then
            Try
                mAutosaveSettings.Validate()
            Catch ex As Global.SurfaceMeasurement.AutosaveSettings.PossibleToOverwriteExistingOutputFileException
                If MessageBox.Show(ex.Message & vbLf & vbLf & "Continue anyway?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End If
        MyBase.OK_Button_Click(sender, e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso mAutosaveSettings IsNot Nothing Then
            RemoveHandler chkAutosaveEnabled.CheckedChanged, AddressOf chkAutosaveEnabled_CheckedChanged
            mAutosaveSettings.Dispose()
            mAutosaveSettings = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
