Imports Velmerel.StudioControls

Partial Public Class AutosaveSettings

  ''' <summary>
  ''' Edits a copy of the metadata in a modal dialog; OK keeps the edits, Cancel drops them.
  ''' </summary>
  Private Sub btnMetadata_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim settings As New MetadataSettings()
    settings.Metadata = New Velmerel.StudioControls.Metadata(mMetadata)
    Using dialog As New VelmeRel.Controls.OkCancelDialog()
      Dim panel = settings.Panel(MetadataSettings.LayoutValue.Advanced)
      dialog.Text = "Metadata"
      dialog.Controls.Add(panel)
      dialog.ClientSize = New Size(panel.Width, panel.Height + 40)
      If dialog.ShowDialog(btnMetadata.FindForm()) = DialogResult.OK Then mMetadata = settings.Metadata
    End Using
  End Sub

End Class
