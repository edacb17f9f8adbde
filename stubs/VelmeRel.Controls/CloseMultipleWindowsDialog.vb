' Stands in for the maker's VelmeRel.Controls library: the Yes/No/Cancel dialog that lists open
' windows with check boxes and a destination folder, used when saving or closing many windows.
Namespace VelmeRel.Controls

    ''' <summary>Tag for a window's tree node: the window's handle and whether its box can be unchecked.</summary>
    Public Class WindowHandleAndShowCheckBox
        Public Sub New(ByVal WindowHandle As IntPtr, ByVal ShowCheckBox As Boolean)
            Me.WindowHandle = WindowHandle
            Me.ShowCheckBox = ShowCheckBox
        End Sub

        Public ReadOnly Property WindowHandle As IntPtr
        Public ReadOnly Property ShowCheckBox As Boolean
    End Class

    Public Interface ICloseMultipleWindowsDialog
        Property DestinationFolder As String
        Property CancelVisible As Boolean
        ReadOnly Property AllItems As List(Of TreeNode)
        Function ShowDialog(ByVal Prompt As String, ByVal Caption As String, ByVal DefaultButton As MessageBoxDefaultButton, ByVal Items As TreeNodeCollection) As DialogResult
    End Interface

    ''' <summary>
    ''' Shows copies of the given nodes with check boxes; node text can be edited and is the name
    ''' an item is saved under. Yes, No or Cancel is returned; after Yes, AllItems holds the
    ''' checked nodes of every level and DestinationFolder the chosen folder.
    ''' </summary>
    Public Class CloseMultipleWindowsDialog
        Inherits Form
        Implements ICloseMultipleWindowsDialog

        Private ReadOnly lblPrompt As New System.Windows.Forms.Label With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(396, 34)}
        Private WithEvents tvItems As New TreeView With {.CheckBoxes = True, .LabelEdit = True, .ShowNodeToolTips = True, .Location = New Point(12, 50), .Size = New Size(396, 180)}
        Private ReadOnly lblFolder As New System.Windows.Forms.Label With {.AutoSize = True, .Text = "Destination Folder", .Location = New Point(12, 242)}
        Private ReadOnly txtFolder As New TextBox With {.Location = New Point(12, 260), .Width = 356}
        Private WithEvents btnBrowse As New Button With {.Text = "...", .Location = New Point(374, 258), .Size = New Size(34, 23)}
        Private ReadOnly btnYes As New Button With {.Text = "Yes", .DialogResult = DialogResult.Yes, .Location = New Point(170, 296)}
        Private ReadOnly btnNo As New Button With {.Text = "No", .DialogResult = DialogResult.No, .Location = New Point(251, 296)}
        Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(332, 296)}

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 330)
            Controls.AddRange(New Control() {lblPrompt, tvItems, lblFolder, txtFolder, btnBrowse, btnYes, btnNo, btnCancel})
            CancelButton = btnCancel
        End Sub

        Public Property DestinationFolder As String Implements ICloseMultipleWindowsDialog.DestinationFolder
            Get
                Return txtFolder.Text
            End Get
            Set(value As String)
                txtFolder.Text = value
            End Set
        End Property

        Public Property CancelVisible As Boolean Implements ICloseMultipleWindowsDialog.CancelVisible
            Get
                Return btnCancel.Visible
            End Get
            Set(value As Boolean)
                btnCancel.Visible = value
                CancelButton = If(value, btnCancel, Nothing)
                ControlBox = value
            End Set
        End Property

        Public ReadOnly Property AllItems As List(Of TreeNode) Implements ICloseMultipleWindowsDialog.AllItems
            Get
                Dim list As New List(Of TreeNode)
                Dim walk As Action(Of TreeNodeCollection) = Nothing
                walk = Sub(nodes)
                           For Each n As TreeNode In nodes
                               If n.Checked Then list.Add(n)
                               walk(n.Nodes)
                           Next
                       End Sub
                walk(tvItems.Nodes)
                Return list
            End Get
        End Property

        Public Overloads Function ShowDialog(ByVal Prompt As String, ByVal Caption As String, ByVal DefaultButton As MessageBoxDefaultButton, ByVal Items As TreeNodeCollection) As DialogResult Implements ICloseMultipleWindowsDialog.ShowDialog
            lblPrompt.Text = Prompt
            Text = Caption
            tvItems.Nodes.Clear()
            For Each n As TreeNode In Items
                tvItems.Nodes.Add(DirectCast(n.Clone(), TreeNode))
            Next
            tvItems.ExpandAll()
            Select Case DefaultButton
                Case MessageBoxDefaultButton.Button2 : AcceptButton = btnNo
                Case MessageBoxDefaultButton.Button3 : AcceptButton = If(btnCancel.Visible, btnCancel, btnYes)
                Case Else : AcceptButton = btnYes
            End Select
            ActiveControl = DirectCast(AcceptButton, Button)
            Dim result = ShowDialog()
            ' Closing the window without Cancel on offer counts as No.
            If result = DialogResult.Cancel AndAlso Not btnCancel.Visible Then result = DialogResult.No
            Return result
        End Function

        Private Sub tvItems_BeforeCheck(sender As Object, e As TreeViewCancelEventArgs) Handles tvItems.BeforeCheck
            Dim tag = TryCast(e.Node.Tag, WindowHandleAndShowCheckBox)
            If tag IsNot Nothing AndAlso Not tag.ShowCheckBox Then e.Cancel = True
        End Sub

        Private Sub tvItems_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles tvItems.AfterLabelEdit
            If e.Label IsNot Nothing AndAlso (e.Label.Trim.Length = 0 OrElse e.Label.IndexOfAny(IO.Path.GetInvalidFileNameChars) >= 0) Then
                e.CancelEdit = True
                MessageBox.Show("The name must be a valid file name.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
            Using dlg As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
                If dlg.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = dlg.SelectedPath
            End Using
        End Sub
    End Class

End Namespace
