' Builds a save dialog on top of OkCancelDialog at run time, where the user picks a destination
' folder and a base filename. The labels on either side of the filename box show the fixed prefix
' and the "_<ImageIndex>.tif" suffix that the saved names will get. The caller sets
' CameraGrouping, BaseFilename and DestinationFolder before ShowDialog, and reads BaseFilename and
' DestinationFolder back after OK. The text box shows a shortened folder path, while its Tag keeps
' the full path that DestinationFolder returns. OK is accepted only when the folder exists and the
' base filename passes IsValidFilename.
Imports System.IO

Imports VelmeRel.Controls
Imports VelmeRel.Utility
Imports VelmeRel.Engine.Drivers.ICameraDriver

Partial Public Class frmDICimages
    Public Class SaveImagesDialog
        Inherits OkCancelDialog

        ''' <summary>
        ''' Each control is placed relative to the one before it, so moving one control means moving
        ''' everything that follows. The client area is first widened by 155 pixels to fit the
        ''' 354-wide folder box and the browse button. The height is set last, from the filename
        ''' box's bottom plus 70.
        ''' </summary>
        Public Sub New()
            Text = "Save DIC Images"

            ClientSize = New Size(ClientSize.Width + 155, ClientSize.Height)

            lblDestinationFolder = New Label()
            lblDestinationFolder.Location = New Point(16, 18)
            lblDestinationFolder.Text = "Destination Folder"
            lblDestinationFolder.AutoSize = True
            Controls.Add(lblDestinationFolder)

            txtDestinationFolder = New TextBox()
            txtDestinationFolder.TabStop = False
            txtDestinationFolder.Location = New Point(lblDestinationFolder.Left, lblDestinationFolder.Bottom + 2)
            txtDestinationFolder.Width = 354
            txtDestinationFolder.ReadOnly = True
            Controls.Add(txtDestinationFolder)

            btnBrowseForDestinationFolder = New Button()
            btnBrowseForDestinationFolder.Location = New Point(txtDestinationFolder.Right + 10, txtDestinationFolder.Top)
            btnBrowseForDestinationFolder.Size = New Size(25, 20)
            btnBrowseForDestinationFolder.Text = "..."
            AddHandler btnBrowseForDestinationFolder.Click, AddressOf btnBrowseForDestinationFolder_Click
            mToolTip.SetToolTip(btnBrowseForDestinationFolder, "Browse For Destination Folder")
            Controls.Add(btnBrowseForDestinationFolder)

            lblImagePair = New Label()
            lblImagePair.AutoSize = True
            lblImagePair.Text = "<ImagePair>_"
            Controls.Add(lblImagePair)
            ' txtBaseFilename starts at this label's Right edge, so the label's auto-sized width
            ' decides where the filename box begins.
            lblImagePair.Location = New Point(txtDestinationFolder.Left, txtDestinationFolder.Bottom + 36)

            txtBaseFilename = New TextBox()
            txtBaseFilename.Location = New Point(lblImagePair.Right, lblImagePair.Top - 3)
            txtBaseFilename.Width = 208
            Controls.Add(txtBaseFilename)

            lblBaseFilename = New Label()
            lblBaseFilename.AutoSize = True
            lblBaseFilename.Text = "Base Filename"
            Controls.Add(lblBaseFilename)
            ' The caption sits above the filename box: its top is the box's top minus the label's
            ' own height and a 2-pixel gap.
            lblBaseFilename.Location = New Point(txtBaseFilename.Left, txtBaseFilename.Top - lblBaseFilename.Height - 2)

            lblImageIndex = New Label()
            lblImageIndex.AutoSize = True
            lblImageIndex.Text = "_<ImageIndex>.tif"
            Controls.Add(lblImageIndex)
            lblImageIndex.Location = New Point(txtBaseFilename.Right, lblImagePair.Top)

            ClientSize = New Size(ClientSize.Width, txtBaseFilename.Bottom + 70)

        End Sub

#Region "User Interface Members"
        Private lblDestinationFolder As Label
        Private txtDestinationFolder As TextBox
        Private btnBrowseForDestinationFolder As Button
        Private lblBaseFilename As Label
        Private txtBaseFilename As TextBox
        Private mToolTip As New ToolTip
        Private lblImagePair As Label
        Private lblImageIndex As Label

        ''' <summary>
        ''' The setter only changes the prefix label for the three listed values; any other value
        ''' keeps the previous prefix text.
        ''' </summary>
        Private mCameraGrouping As DICCameraGroupEnum
        Public Property CameraGrouping() As DICCameraGroupEnum
            Get
                Return mCameraGrouping
            End Get
            Set(ByVal value As DICCameraGroupEnum)
                mCameraGrouping = value
                Select Case mCameraGrouping
                    Case DICCameraGroupEnum.LeftRight
                        lblImagePair.Text = "LeftRight_"
                    Case DICCameraGroupEnum.FrontBack
                        lblImagePair.Text = "FrontBack_"
                    Case DICCameraGroupEnum.All
                        lblImagePair.Text = "<ImagePair>_"
                End Select
                ' The prefix label's width changes with its text, for example from "<ImagePair>_"
                ' to "FrontBack_". The filename box and the suffix label are therefore shifted
                ' again to sit right after it.
                txtBaseFilename.Left = lblImagePair.Right
                lblImageIndex.Left = txtBaseFilename.Right
            End Set
        End Property


#End Region

        Public Property BaseFilename() As String
            Get
                Return txtBaseFilename.Text
            End Get
            Set(ByVal value As String)
                ' Blank or whitespace values are ignored, so the box keeps its previous text. The
                ' getter returns the raw text without validation.
                If Not String.IsNullOrWhiteSpace(value) Then
                    txtBaseFilename.Text = value
                End If
            End Set
        End Property

        Public Property DestinationFolder() As String
            Get
                ' The full path is kept in Tag, which stays Nothing until a non-blank value has
                ' been assigned.
                Return CType(txtDestinationFolder.Tag, String)
            End Get
            Set(ByVal value As String)
                If Not String.IsNullOrWhiteSpace(value) Then
                    txtDestinationFolder.Tag = value
                    ' Only the display text is shortened, by ShortenPath with a limit of 45. When
                    ' the result contains "...", the full path becomes the tool tip; otherwise the
                    ' tool tip is cleared.
                    txtDestinationFolder.Text = VelmeRel.Utility.Path.ShortenPath(CType(txtDestinationFolder.Tag, String), 45)
                    If txtDestinationFolder.Text.Contains("...") Then
                        mToolTip.SetToolTip(txtDestinationFolder, CType(txtDestinationFolder.Tag, String))
                    Else
                        mToolTip.SetToolTip(txtDestinationFolder, String.Empty)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The browser opens at the current folder only if that folder still exists. A chosen path
        ''' goes through DestinationFolder, so Tag, display text and tool tip stay in step.
        ''' </summary>
        Private Sub btnBrowseForDestinationFolder_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim folderBrowser = New WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser()

            If Directory.Exists(CType(txtDestinationFolder.Tag, String)) Then
                folderBrowser.RootFolder = CType(txtDestinationFolder.Tag, String)
            End If

            folderBrowser.Title = "Select the destination folder for the saved DIC image files"

            If folderBrowser.ShowDialog() = DialogResult.OK Then
                DestinationFolder = folderBrowser.SelectedPath
            End If

        End Sub
        ''' <summary>
        ''' Before the dialog opens, a missing or unset folder falls back to the user's Documents
        ''' folder, and OK gets focus. Because this is Overloads rather than Overrides, it runs only
        ''' when called through a SaveImagesDialog reference.
        ''' </summary>
        Public Overloads Function ShowDialog() As DialogResult

            If Not Directory.Exists(DestinationFolder) Then
                DestinationFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End If

            Me.ActiveControl = OK_Button

            Return MyBase.ShowDialog()

        End Function

        ''' <summary>
        ''' Both checks run before the base handler. A failing check returns without calling the
        ''' base handler, so the dialog stays open for the user to correct the input.
        ''' </summary>
        Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)

            Dim destfolder As String = DestinationFolder

            If Not Directory.Exists(destfolder) Then
                MessageBox.Show("The specified 'Destination Folder' does not exist: " & ControlChars.Lf & destfolder, Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Try
                ' IsValidFilename reports a problem by throwing, and its return value is not used.
                ' The exception message completes the sentence that starts "The 'Base Filename' "
                ' in the error box.
                txtBaseFilename.Text.IsValidFilename()
            Catch ex As Exception
                MessageBox.Show("The 'Base Filename' " & ex.Message & ControlChars.Cr & ControlChars.Cr & "Enter a valid Base Filename.", "Edit ROI Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtBaseFilename.Focus()
                Exit Sub
            End Try

            MyBase.OK_Button_Click(sender, e)

        End Sub

        ''' <summary>
        ''' The browse handler is detached before base disposal. The null check covers disposal
        ''' before the button existed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If btnBrowseForDestinationFolder IsNot Nothing Then
                RemoveHandler btnBrowseForDestinationFolder.Click, AddressOf btnBrowseForDestinationFolder_Click
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Class
