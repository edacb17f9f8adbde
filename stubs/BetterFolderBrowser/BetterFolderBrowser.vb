' Stand-in for WK.Libraries.BetterFolderBrowserNS (BetterFolderBrowser): not served by the registries reached
' here. It shows the WinForms FolderBrowserDialog, which works on Mono.

Namespace WK.Libraries.BetterFolderBrowserNS

    Public Class BetterFolderBrowser
        Private mSelectedPath As String = String.Empty

        ''' <summary>The text shown above the folder tree.</summary>
        Public Property Title As String = String.Empty
        ''' <summary>The folder selected when the dialog opens, if it exists.</summary>
        Public Property RootFolder As String = String.Empty

        Public ReadOnly Property SelectedPath As String
            Get
                Return mSelectedPath
            End Get
        End Property

        Public Function ShowDialog() As DialogResult
            Using dialog As New FolderBrowserDialog()
                dialog.Description = Title
                dialog.ShowNewFolderButton = True
                If Not String.IsNullOrEmpty(RootFolder) AndAlso IO.Directory.Exists(RootFolder) Then dialog.SelectedPath = RootFolder
                Dim result As DialogResult = dialog.ShowDialog()
                If result = DialogResult.OK Then mSelectedPath = dialog.SelectedPath
                Return result
            End Using
        End Function
    End Class

End Namespace
