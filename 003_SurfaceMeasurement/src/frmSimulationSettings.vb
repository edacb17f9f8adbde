Imports VelmeRel
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.ThermalProfile.VB
Imports VelmeRel.Utility
Imports WK.Libraries.BetterFolderBrowserNS

''' <summary>
''' Settings window for the simulated camera source. Two recent lists, of files and of folders, are
''' kept in UserConfiguration. Each combobox lists its items in the same order as its config list,
''' so item i of the combobox is entry i of the list. Any change to one must be repeated on the
''' other.
''' </summary>
Public Class frmSimulationSettings
    ''' <summary>
    ''' Listeners receive the full path. The combobox shows only the file name without its
    ''' extension.
    ''' </summary>
    Public Event LoadSimulatedCameraImage(sender As Object, Filename As String)

    Private grpCameraData As GroupBox
    Private rbtCameraDataSingleFile As RadioButton
    Private cmbCameraSourceFile As ComboBox
    Private btnBrowseForCameraSourceFile As Button

    Private rbtCameraDataFolder As RadioButton
    Private cmbCameraSourceFolder As ComboBox
    Private btnBrowseForCameraSourceFolder As Button

    Private panSourceFolderFileType As Panel
    Private rbtAkxPhase As RadioButton
    Private rbtAkxDisp As RadioButton
    Private chkIncludeSubfolders As CheckBox
    Private chkRandomOrder As CheckBox

#Region " Folder Data Scanning Variables "

    'Variables used to hold a list of folder file names when using a folder for the Simulated Camera Image Data.

    Private mSourceFolder As String ': The folder containing the images to use as the Simulated Camera Image
    ''' <summary>
    ''' Both lists are rebuilt together in ScanFolderFiles, so they always hold the same files and
    ''' the same count. An index that is valid in one is valid in the other.
    ''' </summary>
    Private mSourceFolderFiles As List(Of String) ': Ordered list of the files in the folder containing the images to use
    Private mRandomSourceFolderFiles As List(Of String) ': Randomly ordered list of the files in the folder containing the images to use
    ''' <summary>
    ''' Holds a 1-based position after NextSourceFile has run, and 0 before the first call after a
    ''' scan or reset. The list index used is FileCounter - 1.
    ''' </summary>
    Private FileCounter As Integer ': Current file index being used
    Private CycleCounter As Integer ': Number of times the full list of files has been cycled through

#End Region

#Region " Form Setup Code "

#Region " GUI Helper Class "

    ''' <summary>
    ''' DirectoryInfo does not require the folder to exist. ToString shows only the last path
    ''' segment in the dropdown, and the full path comes from Folder.FullName.
    ''' </summary>
    Private Class ComboboxFolder
        'Class used to store a directory in the Combobox along with displaying the directory name
        'and showing the full folder name in the tooltip of the combo box.

        Private mDirectoryInfo As IO.DirectoryInfo

        Public ReadOnly Property Folder As IO.DirectoryInfo
            Get
                Return mDirectoryInfo
            End Get
        End Property

        Public Sub New(Folder As String)
            mDirectoryInfo = New IO.DirectoryInfo(Folder)
        End Sub

        Public Overrides Function ToString() As String
            Return mDirectoryInfo.Name
        End Function
    End Class

#End Region

    Public Enum ModeValue
        SingleFile
        Folder
    End Enum

    ''' <summary>
    ''' When True, closing the window only hides it. The instance, its folder lists and its counters
    ''' stay alive for NextSourceFile.
    ''' </summary>
    Private mHideOnClose As Boolean
    Public Sub New(ByVal HideOnClose As Boolean)
        MyBase.New()

        Me.InitializeComponent()

#Region "GUI Design"

        'Add the source selection group box
        grpCameraData = New GroupBox
        grpCameraData.Text = "Camera Data Source"
        grpCameraData.Size = New Drawing.Size(214, 220)
        grpCameraData.Location = New Drawing.Point(14, 14)

        ' grpCameraData is built in code and pushes the designer groups down. grpLoadOptions and
        ' chkCameraNoise are repositioned further on to make room for it.
        Panel1.Controls.Add(grpCameraData)

        'Add the Single File Source option
        rbtCameraDataSingleFile = New RadioButton
        AddHandler rbtCameraDataSingleFile.Click, AddressOf rbtCameraDataSingleFile_Click
        rbtCameraDataSingleFile.Checked = True
        rbtCameraDataSingleFile.AutoSize = True
        rbtCameraDataSingleFile.Location = New Drawing.Point(12, 22)
        rbtCameraDataSingleFile.Text = "File"
        rbtCameraDataSingleFile.TabIndex = 0
        grpCameraData.Controls.Add(rbtCameraDataSingleFile)

        'Add the source file combobox
        cmbCameraSourceFile = New ComboBox
        AddHandler cmbCameraSourceFile.SelectionChangeCommitted, AddressOf cmbCameraSourceFile_SelectionChangeCommitted
        cmbCameraSourceFile.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCameraSourceFile.Location = New Drawing.Point(rbtCameraDataSingleFile.Left, rbtCameraDataSingleFile.Bottom + 4)
        cmbCameraSourceFile.Width = 160
        cmbCameraSourceFile.TabIndex = 1
        grpCameraData.Controls.Add(cmbCameraSourceFile)

        'Add the Add Camera Source File Button
        btnBrowseForCameraSourceFile = New Button
        AddHandler btnBrowseForCameraSourceFile.Click, AddressOf btnBrowseForCameraSourceFile_Click
        btnBrowseForCameraSourceFile.Location = New Drawing.Point(cmbCameraSourceFile.Right + 6, cmbCameraSourceFile.Top)
        btnBrowseForCameraSourceFile.Size = New Drawing.Size(25, 20)
        btnBrowseForCameraSourceFile.TabIndex = 2
        btnBrowseForCameraSourceFile.Text = "..."
        grpCameraData.Controls.Add(btnBrowseForCameraSourceFile)

        'Add the Source Folder selection
        rbtCameraDataFolder = New RadioButton
        AddHandler rbtCameraDataFolder.Click, AddressOf rbtCameraDataFolder_Click
        rbtCameraDataFolder.Checked = False
        rbtCameraDataFolder.AutoSize = True
        rbtCameraDataFolder.Location = New Drawing.Point(cmbCameraSourceFile.Left, cmbCameraSourceFile.Bottom + 16)
        rbtCameraDataFolder.Text = "Source Folder"
        rbtCameraDataFolder.TabIndex = 3
        grpCameraData.Controls.Add(rbtCameraDataFolder)

        'Add the source folder combobox
        cmbCameraSourceFolder = New ComboBox
        AddHandler cmbCameraSourceFolder.SelectionChangeCommitted, AddressOf cmbCameraSourceFolder_SelectionChangeCommitted
        cmbCameraSourceFolder.Enabled = False
        cmbCameraSourceFolder.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCameraSourceFolder.Location = New Drawing.Point(rbtCameraDataFolder.Left, rbtCameraDataFolder.Bottom + 4)
        cmbCameraSourceFolder.Width = 160
        cmbCameraSourceFolder.TabIndex = 4
        grpCameraData.Controls.Add(cmbCameraSourceFolder)

        'Add the Add Camera Source Folder button
        btnBrowseForCameraSourceFolder = New Button
        btnBrowseForCameraSourceFolder.Enabled = False
        AddHandler btnBrowseForCameraSourceFolder.Click, AddressOf btnBrowseForCameraSourceFolder_Click
        btnBrowseForCameraSourceFolder.Location = New Drawing.Point(cmbCameraSourceFolder.Right + 6, cmbCameraSourceFolder.Top)
        btnBrowseForCameraSourceFolder.Size = New Drawing.Size(25, 20)
        btnBrowseForCameraSourceFolder.TabIndex = 5
        btnBrowseForCameraSourceFolder.Text = "..."
        grpCameraData.Controls.Add(btnBrowseForCameraSourceFolder)

        'The source folder selector contains a radio button that determines what file types to
        'use when scanning folders.
        panSourceFolderFileType = New Panel
        panSourceFolderFileType.Location = New Drawing.Point(cmbCameraSourceFolder.Left, cmbCameraSourceFolder.Bottom + 2)
        grpCameraData.Controls.Add(panSourceFolderFileType)

        'The akx_phase file type is similar in function to IntelliWaveV files.  It is not used for
        'processing or file storage and for all intent is simply an internal raw data file.  Files
        'load faster as no processing is required to generate the data.  Files load as the system is
        'processing them.
        rbtAkxPhase = New RadioButton
        AddHandler rbtAkxPhase.Click, AddressOf rbtAkxPhase_click
        rbtAkxPhase.Enabled = False
        rbtAkxPhase.Checked = True
        rbtAkxPhase.AutoSize = True
        rbtAkxPhase.Text = "akx_phase"
        panSourceFolderFileType.Controls.Add(rbtAkxPhase)

        'Akx_disp files are the same as akx_phase files except they come from the display data
        rbtAkxDisp = New RadioButton
        AddHandler rbtAkxDisp.Click, AddressOf rbtAkxDisp_Click
        rbtAkxDisp.Enabled = False
        rbtAkxDisp.AutoSize = True
        rbtAkxDisp.Text = "akx_disp"
        rbtAkxDisp.Left = rbtAkxPhase.Right + 8
        panSourceFolderFileType.Controls.Add(rbtAkxDisp)
        ' Size the panel to the right and bottom edges of its last radio button so both buttons
        ' fit without clipping.
        panSourceFolderFileType.Size = New Drawing.Size(rbtAkxDisp.Right, rbtAkxDisp.Bottom)

        'Include Subfolders checkbox determines if subfolders will be scanned when acquiring file lists
        chkIncludeSubfolders = New CheckBox
        AddHandler chkIncludeSubfolders.Click, AddressOf chkIncludeSubfolders_Click
        chkIncludeSubfolders.Text = "Include Subfolders"
        chkIncludeSubfolders.Enabled = False
        chkIncludeSubfolders.Checked = True
        chkIncludeSubfolders.AutoSize = True
        chkIncludeSubfolders.Location = New Drawing.Point(panSourceFolderFileType.Left, panSourceFolderFileType.Bottom + 8)
        grpCameraData.Controls.Add(chkIncludeSubfolders)

        'Random order checkbox is used when cycling through files randomly
        chkRandomOrder = New CheckBox
        AddHandler chkRandomOrder.Click, AddressOf chkRandomOrder_Click
        chkRandomOrder.Enabled = False
        chkRandomOrder.Text = "Random Order"
        chkRandomOrder.AutoSize = True
        chkRandomOrder.Location = New Drawing.Point(chkIncludeSubfolders.Left, chkIncludeSubfolders.Bottom + 8)
        grpCameraData.Controls.Add(chkRandomOrder)

        'Resize the camera data group box to fit the items on it
        grpCameraData.Height = chkRandomOrder.Bottom + 8

        'Set the positions of the elements below the source image group.  Note the group box bounds
        'must be set before elements below it are moved.  If not, spacing shifts occur from moving
        'elements below the group box before the group box finishes adjusting in size.
        grpLoadOptions.Location = New Drawing.Point(grpLoadOptions.Location.X, grpCameraData.Bottom + 10)
        ' This depends on grpLoadOptions having just been moved, because it reads
        ' grpLoadOptions.Bottom.
        chkCameraNoise.Location = New Drawing.Point(chkCameraNoise.Left, grpLoadOptions.Bottom + 10)

        mStatusStrip = New StatusStrip
        mStatusStrip.ShowItemToolTips = True
        tsslStatus = New ToolStripStatusLabel
        mStatusStrip.Items.Add(tsslStatus)
        Me.Controls.Add(mStatusStrip)

        ' The status strip docks at the bottom and takes its own height, so it is added to the
        ' height. Without it the strip would cover chkCameraNoise.
        Me.ClientSize = New Drawing.Size(Me.ClientSize.Width, chkCameraNoise.Bottom + 12 + mStatusStrip.Height)

#End Region

        mHideOnClose = HideOnClose

        ' The singleton event keeps a reference to this form for as long as the handler stays
        ' attached.
        AddHandler EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf ThermalProfiler_STATE_CHANGED

        'Set check boxes to reflect the current state
        chkSetROIToSourceImageBounds.Checked = UserConfiguration.Singleton.OnCameraFileLoadSetROI
        ' Setting Checked here fires the CheckedChanged or CheckStateChanged handlers whenever the
        ' value differs from the designer default. Each of those writes the value back and calls
        ' UserConfiguration.Save.
        chkUseFileGratingFringeValue.Checked = UserConfiguration.Singleton.OnCameraFileLoadSetGratingFringeValue
        chkUseFilePhaseAmplitudeThreshold.Checked = UserConfiguration.Singleton.OnCameraFileLoadSetPhaseAmplitude

        'Set the simulator checkbox
        chkCameraNoise.Checked = CBool(DriverMgr.singleton.drv_camera.global_properties.Item(ICameraDriver.PropertyName.SimulateNoise).val)

        'Set up the tooltips for the comboboxes and buttons
        myToolTip = New ToolTip

        'Load the source file and source folder comboboxes.  Order the selection with the most recent at the top. Remove invalid entries.
        AddHandler cmbCameraSourceFile.DropDown, AddressOf Utility.Misc.AdjustComboboxDropDownWidth
        AddHandler cmbCameraSourceFolder.DropDown, AddressOf Utility.Misc.AdjustComboboxDropDownWidth

        'Set the source file and source folder to empty
        PreviousSourceFileIndex = -1
        ' -1 means nothing has been picked yet, so the first committed selection always differs
        ' from it and gets processed.
        PreviousSourceFolderIndex = -1

        'Set the tooltips for things that are only visible when a file is selected to help keep the GUI
        'as simple as possible until things are selected and loaded into the system.
        myToolTip.SetToolTip(btnBrowseForCameraSourceFile, "Browse For Camera Source File")
        myToolTip.SetToolTip(btnBrowseForCameraSourceFolder, "Browse For Camera Source Folder")

        'Remove items from the Camera Source File combobox that no longer exist
        If UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Count > 0 Then
            'Create a list of items to remove.
            Dim FilesToRemove As New List(Of Integer)
            For Each File As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFile
                If Not IO.File.Exists(File) Then
                    FilesToRemove.Add(UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.IndexOf(File))
                End If
            Next

            'Remove the items from the combobox and list.
            If FilesToRemove.Count > 0 Then
                ' Indexes are collected in ascending order and removed from the highest down.
                ' Removing from the end does not shift the indexes still waiting to be removed.
                FilesToRemove.Reverse()
                For Each File_Index As Integer In FilesToRemove
                    UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.RemoveAt(File_Index)
                Next
            End If
        End If

        'Add the source files to the combobox
        For Each File As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFile
            ' Filled after the missing entries are pruned, so the combobox items match the config
            ' list one for one.
            cmbCameraSourceFile.Items.Add(IO.Path.GetFileNameWithoutExtension(File))
        Next File

        'Do the same for the source folder, except ignore selecting an item as the default
        'Remove items from the Camera Source Folder combobox that no longer exist
        If UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Count > 0 Then
            'Create a list of items to remove.
            Dim FoldersToRemove As New List(Of Integer)
            For Each Folder As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder
                If Not IO.Directory.Exists(Folder) Then
                    FoldersToRemove.Add(UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.IndexOf(Folder))
                End If
            Next

            'Remove the items from the combobox and list.
            If FoldersToRemove.Count > 0 Then
                FoldersToRemove.Reverse()
                For Each Folder_Index As Integer In FoldersToRemove
                    UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.RemoveAt(Folder_Index)
                Next
            End If
        End If

        'Add the source folders to the combobox
        For Each Folder As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder
            ' Unlike the file list, no folder is selected here. The folder lists stay empty until
            ' the user picks or browses.
            cmbCameraSourceFolder.Items.Add(New ComboboxFolder(Folder))
        Next Folder
    End Sub

    Public ReadOnly Property Mode As ModeValue
        Get
            ' Any state other than the File radio button being checked counts as Folder mode.
            If rbtCameraDataSingleFile.Checked Then
                Return ModeValue.SingleFile
            Else
                Return ModeValue.Folder
            End If
        End Get
    End Property

#End Region

#Region " Main Form Tool Strip Configuration Options "

    ''' <summary>
    ''' Used to stop the form from closing when the user hits the X
    ''' </summary>
    ''' <param name="sender">System Passed Parameter</param>
    ''' <param name="e">System Passed Parameter</param>
    Private Sub frmCameraControl_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' When mHideOnClose is False the close goes ahead after hiding. When it is True the close
        ' is cancelled and the form is only hidden.
        e.Cancel = mHideOnClose
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Turns the simulated camera noise of the camera driver on or off
    ''' </summary>
    ''' <param name="sender">System Passed Parameter</param>
    ''' <param name="e">System Passed Parameter</param>
    Private Sub chkCameraNoise_CheckedChanged(sender As Object, e As EventArgs) Handles chkCameraNoise.CheckedChanged
        UserConfiguration.Singleton.SimulateLiveView = chkCameraNoise.Checked
        ' The driver and the saved configuration are both updated from the same value, so they
        ' stay in step.
        DriverMgr.singleton.drv_camera.global_properties.Item(ICameraDriver.PropertyName.SimulateNoise).set(UserConfiguration.Singleton.SimulateLiveView)
        UserConfiguration.Singleton.Save()
    End Sub

#End Region

#Region " Form Special Effects - Show That Options Are Grayed When Not Selected "

    Private Sub rbtCameraDataSingleFile_Click(sender As Object, e As EventArgs)
        cmbCameraSourceFile.Enabled = True
        btnBrowseForCameraSourceFile.Enabled = True
        cmbCameraSourceFolder.Enabled = False
        btnBrowseForCameraSourceFolder.Enabled = False
        rbtAkxPhase.Enabled = False
        rbtAkxDisp.Enabled = False
        chkIncludeSubfolders.Enabled = False
        chkRandomOrder.Enabled = False

        ' Clears the cycle and index status, which only applies in folder mode.
        tsslStatus.Text = String.Empty

        'Make sure the source folder dropdown is not selected
        cmbCameraSourceFolder.SelectedIndex = -1

        'Set the Enable ROI when loading image files state
        chkSetROIToSourceImageBounds.Checked = True
    End Sub
#End Region

#Region " Smart Dropdowns "

    Private ChangingCameraSourceFileIndex As Boolean
    Private ChangingCameraSourceFolderIndex As Boolean

    Private PreviousSourceFileIndex As Integer
    Private PreviousSourceFolderIndex As Integer

    Private myToolTip As ToolTip

    Private Sub cmbCameraSourceFile_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This guard stops a nested run while the list and combobox are being rebuilt. Every exit
        ' path must clear it again.
        If ChangingCameraSourceFileIndex Then Exit Sub
        ChangingCameraSourceFileIndex = True

        'A file is being added to the source file list and loaded.  The file could already be in the list
        If PreviousSourceFileIndex <> cmbCameraSourceFile.SelectedIndex Then
            'Verify the file still exists. Return if its missing
            If Not IO.File.Exists(UserConfiguration.Singleton.RecentSimulatedCameraSourceFile(cmbCameraSourceFile.SelectedIndex)) Then
                MessageBox.Show("Selected file no longer exists.", "Source File", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The config list and the combobox are pruned at the same index so they stay
                ' parallel.
                UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.RemoveAt(cmbCameraSourceFile.SelectedIndex)
                cmbCameraSourceFile.Items.RemoveAt(cmbCameraSourceFile.SelectedIndex)
                ' A SelectedIndex set from code does not raise SelectionChangeCommitted, so the
                ' new top entry is shown but not loaded.
                If cmbCameraSourceFile.Items.Count > 0 Then cmbCameraSourceFile.SelectedIndex = 0
                ChangingCameraSourceFileIndex = False
                Exit Sub
            End If

            'Get the selected file path
            Dim FileName As String = UserConfiguration.Singleton.RecentSimulatedCameraSourceFile(cmbCameraSourceFile.SelectedIndex)
            ' The event is raised with the full path before the list is reordered. SelectedIndex
            ' still refers to the picked entry here.
            RaiseEvent LoadSimulatedCameraImage(Me, FileName)

            'Remove the new file name from the recent source file list 
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.RemoveAt(cmbCameraSourceFile.SelectedIndex)

            'Add the file name to the recent source file list at the top of list
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Insert(0, FileName)

            'Update the file combobox
            cmbCameraSourceFile.Items.Clear()
            For Each File As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFile
                cmbCameraSourceFile.Items.Add(IO.Path.GetFileNameWithoutExtension(File))
            Next File
            ' The picked file is now entry 0, so selecting 0 shows it.
            cmbCameraSourceFile.SelectedIndex = 0

            'Update the selected index tracker
            PreviousSourceFileIndex = cmbCameraSourceFile.SelectedIndex

            'Set the tooltip to the full path file name
            myToolTip.SetToolTip(cmbCameraSourceFile, FileName)

            'Save the new user configuration
            UserConfiguration.Singleton.Save()
        End If

        ChangingCameraSourceFileIndex = False
    End Sub

    Private Sub btnBrowseForCameraSourceFile_Click(sender As Object, e As EventArgs)
        Dim FileName As String = LaunchSelectFileDialog()
        If Not String.IsNullOrWhiteSpace(FileName) Then

            'Make sure the selected file can be loaded by loading it
            Try
                ' Loading is used as the validity test. Any exception means the file is rejected
                ' and the recent list is left unchanged.
                CType(Application.OpenForms("frmMain"), frmMain).LoadSimulatedCameraImage(FileName, False)
            Catch ex As Exception
                MessageBox.Show("The selected file is invalid.")
                Exit Sub
            End Try

            'Remove the new file name from the recent source file list if it is already in it
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Contains(FileName) Then UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Remove(FileName)

            'If the recent source file list has 8 entries, then remove the last member of the list
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Count = 8 Then
                UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.RemoveAt(UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Count - 1)
            End If

            'Remove the file again if it is still in the list for some reason, then add it to the top of the list
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Contains(FileName) Then UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Remove(FileName)
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.Insert(0, FileName)

            'Update the file combobox
            cmbCameraSourceFile.Items.Clear()
            For Each File As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFile
                cmbCameraSourceFile.Items.Add(IO.Path.GetFileNameWithoutExtension(File))
            Next File
            cmbCameraSourceFile.SelectedIndex = 0

            'Set the tooltip to the full path file name
            myToolTip.SetToolTip(cmbCameraSourceFile, FileName)

            'Save the new user configuration
            UserConfiguration.Singleton.Save()
        End If
    End Sub


    Private Sub rbtCameraDataFolder_Click(sender As Object, e As EventArgs)
        cmbCameraSourceFolder.Enabled = True
        btnBrowseForCameraSourceFolder.Enabled = True
        ' The file type, subfolder and order options only apply to folder scanning, so they are
        ' enabled only in this mode.
        rbtAkxPhase.Enabled = True
        rbtAkxDisp.Enabled = True
        chkIncludeSubfolders.Enabled = True
        chkRandomOrder.Enabled = True
        cmbCameraSourceFile.Enabled = False
        btnBrowseForCameraSourceFile.Enabled = False

        'Clear the source folder selection
        cmbCameraSourceFolder.SelectedIndex = -1

        'Set the Enable ROI when loading image files state
        chkSetROIToSourceImageBounds.Checked = False
    End Sub

    Private Sub btnBrowseForCameraSourceFolder_Click(sender As Object, e As EventArgs)
        Dim BFB As New BetterFolderBrowser
        BFB.Title = "Select the camera data source folder"
        If BFB.ShowDialog = DialogResult.OK Then
            Dim SelectedFolder As String = BFB.SelectedPath

            'Remove the new folder from the recent source folder list if it is already in it
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Contains(SelectedFolder) Then UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Remove(SelectedFolder)

            'If the recent source folder list has 8 entries, then remove the last member of the list
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Count = 8 Then
                UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.RemoveAt(UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Count - 1)
            End If

            'Remove the folder again if it is still in the list for some reason, then add it to the top of the list
            If UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Contains(SelectedFolder) Then UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Remove(SelectedFolder)
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Insert(0, SelectedFolder)

            'Update the Folder combobox
            cmbCameraSourceFolder.Items.Clear()
            For Each Folder As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder
                cmbCameraSourceFolder.Items.Add(New ComboboxFolder(Folder))
            Next Folder
            ' A SelectedIndex set from code does not raise SelectionChangeCommitted, so the folder
            ' is scanned directly below. No file is loaded from it here.
            cmbCameraSourceFolder.SelectedIndex = 0

            'Set the file cycling information
            mSourceFolder = SelectedFolder
            ' mSourceFolder must be set before ScanFolderFiles, which enumerates that path.
            ScanFolderFiles()

            'Set the tooltip to the full path Folder name
            myToolTip.SetToolTip(cmbCameraSourceFolder, CType(cmbCameraSourceFolder.Items(0), ComboboxFolder).Folder.FullName)

            'Save the new user configuration
            UserConfiguration.Singleton.Save()
        End If
    End Sub

    ''' <summary>
    ''' Returns String.Empty on cancel or on a rejected extension, and callers treat an empty result
    ''' as no selection.
    ''' </summary>
    Private Function LaunchSelectFileDialog() As String
        Dim ofd As New OpenFileDialog()
        ofd.Title = "Select Source Camera File"
        ofd.FileName = ""
        'Allow opening both displacement and phase data types. The types are sorted on extension
        Dim Types = New List(Of FileType)
        Types.Add(Utility.FileType.Phase())
        Types.Add(Utility.FileType.Displacement())
        ofd.Filter = FileType.AssembleFileDialogFilter(Types)
        If ofd.ShowDialog() <> DialogResult.OK Then
            Return String.Empty
        End If
        'Accept only the displacement and phase data types.
        Dim selectedFile As String = ofd.FileName
        ' A name typed into the dialog need not match the filter, so the extension is checked
        ' again. The comparison ignores case.
        Dim extension As String = System.IO.Path.GetExtension(selectedFile).ToLower()
        For Each t In Types
            If extension = "." & t.Extension.ToLower Then
                Return selectedFile
            End If
        Next
        ' Chr(13) starts the second line of the message.
        MessageBox.Show("The file cannot be opened." + Chr(13) + "Invalid filename specified.", ofd.Title & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return String.Empty
    End Function

    Private Sub cmbCameraSourceFolder_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        If ChangingCameraSourceFolderIndex Then Exit Sub
        ChangingCameraSourceFolderIndex = True

        'A Folder is being added to the source Folder list and loaded.  The Folder could already be in the list
        If PreviousSourceFolderIndex <> cmbCameraSourceFolder.SelectedIndex Then
            'Verify the Folder still exists. Return if its missing
            If Not IO.Directory.Exists(UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder(cmbCameraSourceFolder.SelectedIndex)) Then
                MessageBox.Show("Selected folder no longer exists.", "Source Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.RemoveAt(cmbCameraSourceFolder.SelectedIndex)
                cmbCameraSourceFolder.Items.RemoveAt(cmbCameraSourceFolder.SelectedIndex)
                ' Nothing stays selected after a missing folder is removed, so the option handlers
                ' skip rescanning until another folder is chosen.
                cmbCameraSourceFolder.SelectedIndex = -1
                ChangingCameraSourceFolderIndex = False
                Exit Sub
            End If

            'Get the selected Folder path
            Dim Folder As String = UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder(cmbCameraSourceFolder.SelectedIndex)
            mSourceFolder = Folder

            'Remove the new Folder name from the recent source Folder list 
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.RemoveAt(cmbCameraSourceFolder.SelectedIndex)

            'Add the Folder name to the recent source Folder list at the top of list
            UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Insert(0, mSourceFolder)

            'Update the Folder combobox
            cmbCameraSourceFolder.Items.Clear()
            For Each ImageFolder As String In UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder
                cmbCameraSourceFolder.Items.Add(New ComboboxFolder(ImageFolder))
            Next ImageFolder
            cmbCameraSourceFolder.SelectedIndex = 0

            'Update the selected index tracker
            PreviousSourceFolderIndex = cmbCameraSourceFolder.SelectedIndex

            'Set the tooltip to the full path Folder name
            myToolTip.SetToolTip(cmbCameraSourceFolder, mSourceFolder)

            'Scan the folder for akx_phase or akx_disp files that can then be loaded
            ScanFolderFiles()

            'Load the first akx file found in the folder.
            If mSourceFolderFiles.Count > 0 Then
                Dim FileName As String = mSourceFolderFiles(0)

                'Make sure the selected file can be loaded by loading it
                Try
                    CType(Application.OpenForms("frmMain"), frmMain).LoadSimulatedCameraImage(FileName, False)
                Catch ex As Exception
                    ChangingCameraSourceFolderIndex = False
                    Exit Sub
                End Try
            End If

            'Save the new user configuration
            UserConfiguration.Singleton.Save()
        End If

        ChangingCameraSourceFolderIndex = False
    End Sub

    ''' <summary>
    ''' Requires mSourceFolder to be set. A failed enumeration, such as a missing or inaccessible
    ''' folder, is reported to the user and leaves the file lists empty. Every rescan resets both
    ''' counters and the shuffle.
    ''' </summary>
    Private Sub ScanFolderFiles()
        'This routine will locate all files matching the selected filetype and store the filenames
        'in a list.  The list will be ordered alphabetically.  The filenames will be scrambled and
        'put into a separate list.  The requested options select which list to use when the user
        'wants the next image file.

        Dim FilePattern As String
        ' The file type radio buttons decide the pattern. Only one type is collected per scan.
        If rbtAkxPhase.Checked Then
            FilePattern = "*.akx_phase"
        Else
            FilePattern = "*.akx_disp"
        End If

        'Find all the matching files
        cmbCameraSourceFolder.Invalidate()
        Panel1.Invalidate()
        rbtCameraDataFolder.Text = "Source Folder - Scanning..."
        Panel1.Enabled = False
        Panel1.Invalidate()

        Dim SearchOption As IO.SearchOption
        If chkIncludeSubfolders.Checked Then
            SearchOption = System.IO.SearchOption.AllDirectories
        Else
            SearchOption = System.IO.SearchOption.TopDirectoryOnly
        End If

        ' ToList forces the whole enumeration to run now on the UI thread, so the counts below are
        ' final.
        Try
            mSourceFolderFiles = System.IO.Directory.EnumerateFiles(mSourceFolder, FilePattern, SearchOption).ToList
        Catch ex As Exception
            MessageBox.Show("The folder could not be scanned." + Chr(13) + ex.Message, "Source Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            mSourceFolderFiles = New List(Of String)
        End Try
        rbtCameraDataFolder.Text = "Source Folder (" & mSourceFolderFiles.Count & ")"
        Panel1.Enabled = True
        tsslStatus.Text = "Cycle Counter: 0, Indexer: 0 / " & mSourceFolderFiles.Count

        ' Counters restart at zero, so the next NextSourceFile call returns the first entry of the
        ' chosen list.
        FileCounter = 0
        CycleCounter = 0

        'Scramble the filenames
        Dim FileRandomizer As New Random
        ' Each file gets one random key and the list is sorted by those keys, which produces one
        ' shuffle per scan. The order stays fixed until the next rescan.
        mRandomSourceFolderFiles = (From filename As String In mSourceFolderFiles
                                    Order By FileRandomizer.Next
                                    Select filename).ToList

    End Sub

    Private Sub rbtAkxPhase_click(sender As Object, e As EventArgs)
        ' Rescans only when a folder is selected. Otherwise mSourceFolder may be unset and the
        ' option is simply stored in the control.
        If cmbCameraSourceFolder.SelectedIndex >= 0 Then
            'Scan the folder for akx_phase or akx_disp files that can then be loaded
            ScanFolderFiles()
        End If
    End Sub

    Private Sub rbtAkxDisp_Click(sender As Object, e As EventArgs)
        If cmbCameraSourceFolder.SelectedIndex >= 0 Then
            'Scan the folder for akx_phase or akx_disp files that can then be loaded
            ScanFolderFiles()
        End If
    End Sub

    Private Sub chkIncludeSubfolders_Click(sender As Object, e As EventArgs)
        If cmbCameraSourceFolder.SelectedIndex >= 0 Then
            'Scan the folder for akx_phase or akx_disp files that can then be loaded
            ScanFolderFiles()
        End If
    End Sub

    ''' <summary>
    ''' The cycle restarts from position 0 without reshuffling, so toggling reuses the same random
    ''' order.
    ''' </summary>
    Private Sub chkRandomOrder_Click(sender As Object, e As EventArgs)
        If cmbCameraSourceFolder.SelectedIndex >= 0 Then
            tsslStatus.Text = "Cycle Counter: 0, Indexer: 0 / " & mSourceFolderFiles.Count
            FileCounter = 0
            CycleCounter = 0
        End If
    End Sub

#End Region

#Region " Load From File Options - Show ROI As Source Image Bounds, Features On Load From File... "
    Private Sub chkSetROIToSourceFileBounds_CheckedChanged(sender As Object, e As EventArgs) Handles chkSetROIToSourceImageBounds.CheckedChanged
        UserConfiguration.Singleton.OnCameraFileLoadSetROI = chkSetROIToSourceImageBounds.Checked
        UserConfiguration.Singleton.Save()
    End Sub

    Private Sub chkSetGratingFringeValue_CheckStateChanged(sender As Object, e As EventArgs) Handles chkUseFileGratingFringeValue.CheckStateChanged
        UserConfiguration.Singleton.OnCameraFileLoadSetGratingFringeValue = chkUseFileGratingFringeValue.Checked
        UserConfiguration.Singleton.Save()
    End Sub

    Private Sub chkSetPhaseAmplitudeThreshold_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseFilePhaseAmplitudeThreshold.CheckedChanged
        UserConfiguration.Singleton.OnCameraFileLoadSetPhaseAmplitude = chkUseFilePhaseAmplitudeThreshold.Checked
        UserConfiguration.Singleton.Save()
    End Sub

#End Region

#Region " Prevent Changing Source Image In Simulation If The System Is Acquiring Thermal Profile Data "
    ''' <summary>
    ''' Handles a change in the system profiling state
    ''' </summary>
    ''' <param name="e">System Passed Parameter</param>
    Private Sub ThermalProfiler_STATE_CHANGED(ByVal e As EventProfilerStateChanged)
        ' While the form is hidden no update is made, and Panel1 keeps whatever enabled state it
        ' last had.
        If Not Me.Visible Then Exit Sub

        ' The event can arrive on another thread, so Invoke runs the handler on the UI thread. The
        ' caller blocks until the handler finishes.
        Me.Invoke(New EventMgr.PROFILER_STATE_CHANGED_delegate(AddressOf ThermalProfiler_STATE_CHANGED_Handler), New Object() {e})
    End Sub

    ''' <summary>
    ''' Handles a change in the system profiling state safely from the GUI thread
    ''' </summary>
    ''' <param name="e">System Passed Parameter</param>
    Private Sub ThermalProfiler_STATE_CHANGED_Handler(ByVal e As EventProfilerStateChanged)
        ' Source controls are locked while profiling runs so the simulated image cannot change
        ' mid-acquisition.
        Panel1.Enabled = Not ThermalProfiler.singleton.IsRunning
    End Sub

#End Region

#Region " Private Scanned Folder File Control Variables "

    Private mStatusStrip As StatusStrip
    Private tsslStatus As ToolStripStatusLabel

#End Region

    ''' <summary>
    ''' Return the next source file determined by the current configuration
    ''' </summary>
    Public Function NextSourceFile() As String
        ' Returns String.Empty with the counters unchanged when no folder has been scanned or the
        ' scan found no files.
        If mSourceFolderFiles Is Nothing OrElse mSourceFolderFiles.Count = 0 Then Return String.Empty

        ' Wraps from Count back to 1 and counts a full pass. For example, with 3 files successive
        ' calls use indexes 0, 1, 2, 0, and CycleCounter becomes 1 at the fourth call.
        FileCounter += 1
        If FileCounter > mSourceFolderFiles.Count Then
            FileCounter = 1
            CycleCounter += 1
        End If

        tsslStatus.Text = "Cycle Counter: " & CycleCounter & ", Indexer: " & FileCounter & " / " & mSourceFolderFiles.Count

        Dim FileName As String
        If chkRandomOrder.Checked Then
            ' The random list has the same length as the ordered one, so FileCounter - 1 is in
            ' range for both.
            FileName = mRandomSourceFolderFiles(FileCounter - 1)
        Else
            FileName = mSourceFolderFiles(FileCounter - 1)
        End If

        ' The status label shows only counters, so the full path is put in the tooltip.
        tsslStatus.ToolTipText = FileName

        Return FileName
    End Function

End Class
