Imports VelmeRel.Controls
Imports VelmeRel.PartTracking
Imports VelmeRel.Utility

''' <summary>
''' Saves the parts that part tracking found as PNG images cut from their target images, into a
''' destination folder, named by a filename template: &lt;Target&gt; is the target image's name,
''' &lt;Part&gt; the part's number in its target (from 1) and &lt;Name&gt; the part's name. Either the
''' active target's parts or all targets' parts are saved. Any error keeps the dialog open.
''' </summary>
Public Class SaveTrackedPartsDialog
    Inherits OkCancelDialog

    ''' <summary>
    ''' With targets named A and B, this gives A_1.png, A_2.png, B_1.png and so on.
    ''' </summary>
    Private Const DefaultFilenameTemplate As String = "<Target>_<Part>"

    Private txtDestinationFolder As TextBox
    Private btnBrowseForDestinationFolder As Button
    Private txtFilenameTemplate As TextBox
    Private rbtActiveTarget As RadioButton
    Private rbtAllTargets As RadioButton
    ''' <summary>
    ''' One entry per target image, set by the caller; it may be Nothing, which leaves nothing to
    ''' save.
    ''' </summary>
    Private mResults As List(Of ModelFinderSearchResult)
    Private mActiveResultsIndex As Integer

    Public Sub New()
        Me.Text = "Save Tracked Parts"
        Me.ClientSize = New Size(420, 230)

        Me.Controls.Add(New Label With {.Text = "Destination Folder", .AutoSize = True, .Location = New Point(16, 14)})
        txtDestinationFolder = New TextBox With {.Location = New Point(16, 32), .Width = 350}
        Me.Controls.Add(txtDestinationFolder)
        ' Placed 8 pixels to the right of the folder box.
        btnBrowseForDestinationFolder = New Button With {.Text = "...", .Size = New Size(25, 20), .Location = New Point(txtDestinationFolder.Right + 8, 32)}
        AddHandler btnBrowseForDestinationFolder.Click, AddressOf btnBrowseForDestinationFolder_Click
        Me.Controls.Add(btnBrowseForDestinationFolder)

        Me.Controls.Add(New Label With {.Text = "Filename Template (<Target>, <Part>, <Name>)", .AutoSize = True, .Location = New Point(16, 62)})
        txtFilenameTemplate = New TextBox With {.Location = New Point(16, 80), .Width = 300, .Text = DefaultFilenameTemplate}
        Me.Controls.Add(txtFilenameTemplate)
        ' The extension is shown as fixed, because OK_Button_Click always appends .png.
        Me.Controls.Add(New Label With {.Text = ".png", .AutoSize = True, .Location = New Point(txtFilenameTemplate.Right + 2, 83)})

        ' The active target is the default choice.
        rbtActiveTarget = New RadioButton With {.Text = "Parts of the active target", .AutoSize = True, .Location = New Point(16, 114), .Checked = True}
        rbtAllTargets = New RadioButton With {.Text = "Parts of all targets", .AutoSize = True, .Location = New Point(16, 138)}
        Me.Controls.Add(rbtActiveTarget)
        Me.Controls.Add(rbtAllTargets)
    End Sub

    Public Property DestinationFolder() As String
        Get
            ' The trimmed text is what every check and every path uses.
            Return txtDestinationFolder.Text.Trim()
        End Get
        Set(ByVal value As String)
            txtDestinationFolder.Text = value
        End Set
    End Property

    ''' <summary>A blank value keeps the default template.</summary>
    Public Property FilenameTemplate() As String
        Get
            Return txtFilenameTemplate.Text.Trim()
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrWhiteSpace(value) Then txtFilenameTemplate.Text = value
        End Set
    End Property

    Public Property Results() As List(Of ModelFinderSearchResult)
        Get
            Return mResults
        End Get
        Set(ByVal value As List(Of ModelFinderSearchResult))
            mResults = value
        End Set
    End Property

    ''' <summary>The index in Results of the target shown when the dialog was asked for.</summary>
    Public Property ActiveResultsIndex() As Integer
        Get
            Return mActiveResultsIndex
        End Get
        Set(ByVal value As Integer)
            mActiveResultsIndex = value
        End Set
    End Property

    Private Sub btnBrowseForDestinationFolder_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim folderBrowser = New WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser()
        ' The browser starts in the current folder only when the text names an existing folder.
        If System.IO.Directory.Exists(DestinationFolder) Then folderBrowser.RootFolder = DestinationFolder
        folderBrowser.Title = "Select the destination folder for the tracked part images"
        ' Canceling the browser leaves the text as it was.
        If folderBrowser.ShowDialog() = DialogResult.OK Then DestinationFolder = folderBrowser.SelectedPath
    End Sub

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Directory.Exists is False for an empty path too, so a blank folder is rejected here.
        If Not System.IO.Directory.Exists(DestinationFolder) Then
            MessageBox.Show("The specified 'Destination Folder' does not exist: " & ControlChars.Lf & DestinationFolder, Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Every file name is made and checked before anything is written.
        Dim files As New List(Of KeyValuePair(Of String, Rectangle))
        Dim sources As New List(Of Bitmap)
        ' With no results, or with an active index out of range (5 with 3 results, say), the loop
        ' runs zero times and the "no tracked parts" message follows.
        Dim first As Integer = 0, last As Integer = -1
        If mResults IsNot Nothing AndAlso mResults.Count > 0 Then
            If rbtAllTargets.Checked Then
                last = mResults.Count - 1
            ElseIf mActiveResultsIndex >= 0 AndAlso mActiveResultsIndex < mResults.Count Then
                first = mActiveResultsIndex
                last = mActiveResultsIndex
            End If
        End If
        For r As Integer = first To last
            Dim result As ModelFinderSearchResult = mResults(r)
            If result.Target Is Nothing Then Continue For
            ' An unnamed target is named by its position from 1; index 2 becomes Target3.
            Dim target As String = If(String.IsNullOrWhiteSpace(result.Name), "Target" & (r + 1).ToString(), result.Name)
            Dim imageBounds As New Rectangle(Point.Empty, result.Target.Size)
            For p As Integer = 0 To result.Occurrence.Count - 1
                ' The rounded part is clipped to the image; bounds (-4, 10, 20, 20) on a 100×100
                ' image become (0, 10, 16, 20).
                Dim part As Rectangle = Rectangle.Intersect(Rectangle.Round(result.Occurrence(p).Bounds), imageBounds)
                ' A part that lies wholly outside the image is skipped, yet <Part> keeps p + 1, so
                ' the numbers can have gaps.
                If part.Width < 1 OrElse part.Height < 1 Then Continue For
                ' Replace is case sensitive, so <part> stays in the name as written; a part name
                ' of Nothing removes the <Name> tag.
                Dim name As String = FilenameTemplate.Replace("<Target>", target).Replace("<Part>", (p + 1).ToString()).Replace("<Name>", result.Occurrence(p).Name) & ".png"
                Try
                    ' Only an exception from IsValidFilename rejects the name; its return value is
                    ' not used.
                    name.IsValidFilename()
                Catch ex As Exception
                    MessageBox.Show("The file name '" & name & "': " & ex.Message & ControlChars.Cr & ControlChars.Cr & "Enter a valid Filename Template.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtFilenameTemplate.Focus()
                    Return
                End Try
                ' Names are compared without case, as Windows treats them; a template of only
                ' <Target> gives a target's two parts the same name.
                If files.Any(Function(f) String.Equals(f.Key, name, StringComparison.OrdinalIgnoreCase)) Then
                    MessageBox.Show("The Filename Template gives several parts the name '" & name & "'. Include the <Part> tag.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtFilenameTemplate.Focus()
                    Return
                End If
                files.Add(New KeyValuePair(Of String, Rectangle)(name, part))
                ' sources runs parallel to files, index for index.
                sources.Add(result.Target)
            Next
        Next

        If files.Count = 0 Then
            MessageBox.Show("There are no tracked parts to save.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A failure partway through leaves the files already written in place and keeps the dialog
        ' open.
        Try
            For i As Integer = 0 To files.Count - 1
                ' The rectangle was clipped to the image above; Using disposes each cut image
                ' after saving.
                Using part As Bitmap = sources(i).Clone(files(i).Value, sources(i).PixelFormat)
                    part.Save(System.IO.Path.Combine(DestinationFolder, files(i).Key), System.Drawing.Imaging.ImageFormat.Png)
                End Using
            Next
        Catch ex As Exception
            MessageBox.Show("The tracked parts could not be saved: " & ex.Message, Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The dialog closes with OK only after every file has been written.
        MyBase.OK_Button_Click(sender, e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso btnBrowseForDestinationFolder IsNot Nothing Then
            ' Detached before the base class disposes the controls.
            RemoveHandler btnBrowseForDestinationFolder.Click, AddressOf btnBrowseForDestinationFolder_Click
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
