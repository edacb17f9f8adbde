' Part of the thermal profiler form. It tears the form down by detaching event handlers and, when
' the eTADS thermal source is active, switching the engine back to eDS. It also loads profiles
' from the recent list or the load menu, and runs the save dialogs for output profiles, the graph
' image and the phase and displacement images. Each Launch…Dialog function returns a chosen path
' or an empty result, and the caller checks for that before calling the matching Save routine,
' which validates and writes. On an extension mismatch the dialogs offer Retry and re-open
' themselves recursively. Several of them share the form's myMessageBox* fields to hold the error
' box text.
Imports System.IO
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging.WinControls

Partial Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Detaches every handler this form attached to its own controls and to the shared EventMgr
    ''' singleton, releases the shared viewers from this form's layout, and disposes the manual
    ''' profile controls. Only after that does it switch the thermal source. Any failure in that
    ''' switch logs the error, shows it, and ends the whole process with End.
    ''' </summary>
    Public Sub CleanUp()

        'Shutdown thermal source; Do so before shutting down table drivers 
        '   Having the graph open while shutting down may cause problems (MES weirdness)
        RemoveHandler lblProfileStatus.DragEnter, AddressOf Profile_DragEnter
        RemoveHandler lblProfileStatus.DragDrop, AddressOf Profile_DragDrop
        RemoveHandler ZedGraphControl1.DragEnter, AddressOf Profile_DragEnter
        RemoveHandler ZedGraphControl1.DragDrop, AddressOf Profile_DragDrop
        RemoveHandler mDataGridView.DragEnter, AddressOf Profile_DragEnter
        RemoveHandler mDataGridView.DragDrop, AddressOf Profile_DragDrop
        RemoveHandler mDataGridView.MouseDown, AddressOf mDataGridView_MouseDown

        If Not tsmiRenameThermocouple Is Nothing Then
            RemoveHandler tsmiRenameThermocouple.Click, AddressOf tsmiRenameThermocouple_Click
        End If
        If Not tsmiShowAllInfoColumns Is Nothing Then
            RemoveHandler tsmiShowAllInfoColumns.Click, AddressOf tsmiShowAllInfoColumns_Click
        End If
        If Not tsmiHideAllInfoColumns Is Nothing Then
            RemoveHandler tsmiHideAllInfoColumns.Click, AddressOf tsmiHideAllInfoColumns_Click
        End If
        ' Every plain ToolStripMenuItem in the column header menu, other than the three special
        ' items handled just above, had tsmiInfoColumnVisible_Click attached, so each one is
        ' detached here. The exact type check filters out separators and other item kinds before
        ' the cast in the For Each.
        For Each tsmi As ToolStripMenuItem In ctxmnuColumnHeader.Items.Cast(Of ToolStripItem).Where(Function(x) x.GetType Is GetType(ToolStripMenuItem))
            If (tsmi IsNot tsmiRenameThermocouple) AndAlso (tsmi IsNot tsmiShowAllInfoColumns) AndAlso (tsmi IsNot tsmiHideAllInfoColumns) Then
                RemoveHandler tsmi.Click, AddressOf tsmiInfoColumnVisible_Click
            End If
        Next

        RemoveHandler ctxmnuProfileGauges.Opening, AddressOf ctxmnuProfileGauges_Opening
        RemoveHandler tsmiHideProfileGaugesTable.Click, AddressOf tsmiHideProfileGaugesTable_Click
        RemoveHandler tsmiSaveProfileGaugesTable.Click, AddressOf tsmiSaveProfileGaugesTable_Click
        RemoveHandler tsmiShowProfileGaugesTable.Click, AddressOf tsmiShowProfileGaugesTable_Click
        RemoveHandler myBackgroundSaveProgressDialog.TimerTick, AddressOf myBackgroundSaveProgressDialog_TimerTick
        ' EventMgr.singleton is shared, so any handler left attached here would keep calling into
        ' this form after it closes. Each engine, camera, DAQ and profiler event subscription is
        ' therefore removed.
        RemoveHandler EventMgr.singleton.MESSAGE, AddressOf Engine_MESSAGE
        RemoveHandler EventMgr.singleton.WARNING, AddressOf Engine_WARNING
        RemoveHandler EventMgr.singleton.WARNING_CLEAR, AddressOf Engine_WARNING_CLEAR

        RemoveHandler EventMgr.singleton.ANALYSIS_START, AddressOf Engine_ANALYSIS_START
        RemoveHandler EventMgr.singleton.ROI_ANALYZED, AddressOf Engine_ROI_ANALYZED
        RemoveHandler EventMgr.singleton.ANALYSIS_END, AddressOf Engine_ANALYSIS_END
        RemoveHandler EventMgr.singleton.SAVE_COMPLETE, AddressOf Engine_SAVE_COMPLETE

        RemoveHandler EventMgr.singleton.CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE

        RemoveHandler EventMgr.singleton.DAQ_RESULT, AddressOf Engine_DAQ_RESULT
        RemoveHandler EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Engine_ENGINE_STATE_CHANGED


        RemoveHandler EventMgr.singleton.PROFILE_ERROR, AddressOf ThermalProfiler_ERROR
        RemoveHandler EventMgr.singleton.PROFILE_STEP, AddressOf ThermalProfiler_STEP
        RemoveHandler EventMgr.singleton.PROFILE_STOP, AddressOf ThermalProfiler_STOP
        RemoveHandler EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf ThermalProfiler_STATE_CHANGED


        If Not HistoricalCameraView Is Nothing Then
            RemoveHandler HistoricalCameraView.SelectedROIChanged, AddressOf HistoricalCameraView_SelectedROIChanged
        End If

        If Not tsmiBlower Is Nothing Then
            RemoveHandler tsmiBlower.Click, AddressOf tsmiBlowerMenuItemClicked
        End If
        If Not tsmiExhaust Is Nothing Then
            RemoveHandler tsmiExhaust.Click, AddressOf tsmiExhaustMenuItemClicked
        End If

        If Not ZedGraphControl1 Is Nothing Then
            RemoveHandler ZedGraphControl1.MouseDownEvent, AddressOf ZedGraphControl1_MouseDownEvent
            RemoveHandler ZedGraphControl1.MouseHover, AddressOf ZedGraphControl1_MouseHover
            RemoveHandler ZedGraphControl1.MouseMoveEvent, AddressOf ZedGraphControl1_MouseMoveEvent
        End If

        ' When the DIC camera layout exists, its two annotate viewers held by Globals are taken
        ' out of it, and the layout is taken out of the form. Otherwise the shared ROIViewer is
        ' taken off the recipe camera tab. Either way the shared viewers leave this form's control
        ' tree.
        If Not tlpDICcameras Is Nothing Then
            tlpDICcameras.Controls.Remove(Globals.Singleton().AnnotateViewer1)
            tlpDICcameras.Controls.Remove(Globals.Singleton().AnnotateViewer2)
            TableLayoutPanel1.Controls.Remove(tlpDICcameras)
        ElseIf Not tabRecipeCameraView Is Nothing Then
            tabRecipeCameraView.TabPages(0).Controls.Remove(Globals.Singleton().ROIViewer)

            'When the ROIViewer tables are removed by the line above, the context menu does not 
            '   fully update. The items vanish but the Items enum still returns them as being 
            '   present. Therefore, the Next line raises an exception (can't remove items that 
            '   don't exist).
            If Globals.Singleton().ROIViewer.ContextMenuStrip.Items.Contains(tsmiTabsFollowProfileProgress) Then
                ' The menu item was added to the shared ROIViewer's context menu, so it is taken
                ' back out here. The Contains guard keeps Remove from running when the item is
                ' already gone.
                Globals.Singleton().ROIViewer.ContextMenuStrip.Items.Remove(tsmiTabsFollowProfileProgress)
            End If
        End If

        If Not Me.OptionsToolStripMenuItem Is Nothing Then
            RemoveHandler OptionsToolStripMenuItem.Click, AddressOf OptionsToolStripMenuItem_Click
        End If
        If Not Me.tsmiTabsFollowProfileProgress Is Nothing Then
            RemoveHandler Me.tsmiTabsFollowProfileProgress.Click, AddressOf tsmiTabsFollowProfileProgress_Click
        End If

        If Not Me.HistoricalCameraView Is Nothing Then
            RemoveHandler Me.HistoricalCameraView.SelectedROIChanged, AddressOf HistoricalCameraView_SelectedROIChanged
        End If

        If Not Me.myContextMenuStrip Is Nothing Then
            RemoveHandler Me.myContextMenuStrip.Opening, AddressOf myContextMenuStrip_Opening
        End If

        If Not Me.tsmiOpenFolder Is Nothing Then
            RemoveHandler tsmiOpenFolder.Click, AddressOf OpenFolderToolStripMenuItem_Click
        End If

        If Not Me.TabDisplaySaveImageToolStripMenuItem Is Nothing Then
            RemoveHandler TabDisplaySaveImageToolStripMenuItem.Click, AddressOf SaveImageAsToolStripMenuItem_Click
        End If

        If Not Me.tsslPowerOutputLimit Is Nothing Then
            RemoveHandler tsslPowerOutputLimit.Click, AddressOf tsslPowerOutputLimit_Click
        End If

        If Not Me.tsslExhaustPower Is Nothing Then
            RemoveHandler tsslExhaustPower.Click, AddressOf tsslExhaustPower_Click
        End If

        If Not mfrmCoolingControl Is Nothing Then
            RemoveHandler mfrmCoolingControl.ExhaustPowerChanged, AddressOf mfrmCoolingControl_ExhaustPowerChanged
            RemoveHandler mfrmCoolingControl.Moved, AddressOf mfrmCoolingControl_Moved
        End If

        If Not tsmiManualMode Is Nothing Then
            RemoveHandler tsmiManualMode.Click, AddressOf tsmiManualMode_Click
        End If

        If Not myManualProfileControls Is Nothing Then
            RemoveHandler myManualProfileControls.StartProfiling, AddressOf myManualProfileControls_StartProfiling
            RemoveHandler myManualProfileControls.StopProfiling, AddressOf myManualProfileControls_StopProfiling
            RemoveHandler myManualProfileControls.SetpointChanged, AddressOf myManualProfileControls_SetpointChanged
            RemoveHandler myManualProfileControls.AcquisitionRequested, AddressOf myManualProfileControls_AcquisitionRequested
            RemoveHandler myManualProfileControls.QueueAcquisitionAtSetpoint, AddressOf myManualProfileControls_QueueAcquisitionAtSetpoint
            RemoveHandler myManualProfileControls.CancelQueuedAcquisitionAtSetpoint, AddressOf myManualProfileControls_CancelQueuedAcquisitionAtSetpoint
            ' The manual controls are disposed only after all six of their events are detached,
            ' and only when they were created.
            myManualProfileControls.Dispose()
        End If


        ' Lets queued window messages be processed now that the handlers are gone and before the
        ' hardware switch starts.
        Application.DoEvents()

        ' The hardware switch happens only when the eTADS source is active. It shuts eTADS down,
        ' starts eDS, confirms the drivers are ready, and only then records eDS in Globals and
        ' clears the tabs.
        If Globals.Singleton.ThermalSource = AnalysisEngine.ThermalSource_t.eTADS Then
            Try
                AnalysisEngine.singleton().ShutdownThermalSource()
            Catch ex As Exception
                ' A shutdown error whose message contains "f4" in any letter case is ignored, and
                ' initialisation continues. Any other error is logged with the temperature
                ' controller driver's message, shown to the user, and then End terminates the
                ' application immediately.
                If Not ex.Message.ToLower.Contains("f4") Then
                    Dim strErrorMsg4 As String = ex.Message & " " & DriverMgr.singleton.drv_temperature_controller.msg
                    LogFile.error("ThermalProfiler", strErrorMsg4)
                    MessageBox.Show(strErrorMsg4 & vbCr & vbCr & "Thermal Profiler/Surface Measurement will now close.", "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End
                End If
            End Try

            Try
                AnalysisEngine.singleton().InitThermalSource(AnalysisEngine.ThermalSource_t.eDS)
            Catch ex As Exception
                Dim strErrorMsg3 As String = "There was an unexpected error initializing the " & AnalysisEngine.singleton().BasePlatform.ToString.Replace("_", String.Empty) & " temperature controller: " & ex.Message & strErrorMsg3 & " " & DriverMgr.singleton.drv_temperature_controller.msg
                LogFile.error("ThermalProfiler", strErrorMsg3)
                MessageBox.Show(strErrorMsg3 & vbCr & vbCr & "Thermal Profiler/Surface Measurement will now close.", "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            ' A 100 ms pause is taken before the driver readiness flag is read.
            System.Threading.Thread.Sleep(100)

            If Not DriverMgr.singleton.drivers_ready Then
                Dim strErrorMsg1 As String = "Temperature Controller Driver Failed: " & DriverMgr.singleton.drv_temperature_controller.msg
                LogFile.error("ThermalProfiler", strErrorMsg1)
                MessageBox.Show(strErrorMsg1 & vbCr & vbCr & "Thermal Profiler/Surface Measurement will now close.", "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' Globals records eDS only after initialisation and the readiness check have both
            ' passed, because each failure path ends the process before this line.
            Globals.Singleton().ThermalSource = AnalysisEngine.ThermalSource_t.eDS
            clear_tabs()
        End If
    End Sub

    Private Sub frmTemperatureProfileControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize


    End Sub

    Private Sub Table_Loading(ByVal PercentComplete As Integer)

    End Sub

    Private Sub Table_Loaded()

    End Sub

    Private Sub Graph_Loading(ByVal PercentComplete As Integer)

    End Sub

    Private Sub Graph_Loaded()

    End Sub

    ''' <summary>
    ''' Handles a pick from the recent profiles list. An entry that is not an existing akx_profile
    ''' file is reported and removed permanently. A valid entry is loaded, and its folder becomes
    ''' the next open path.
    ''' </summary>
    Private Sub mRecentProfiles_FileSelected(ByVal sender As Object, ByVal ItemName As String, ByVal ItemIndex As Integer) Handles myRecentProfile.ItemSelected
        Dim myMessage As String = "Cannot load" & vbCr & vbCr & ItemName & vbCr & vbCr & "The file name or path is not valid."

        ' The extension is compared without its leading dot and ignoring case. For example,
        ' "run1.AKX_PROFILE" gives "akx_profile" and passes this check, provided the file also
        ' exists.
        If Not (Path.GetExtension(ItemName).ToLower.Remove(0, 1) = "akx_profile") Or Not File.Exists(ItemName) Then
            MessageBox.Show(myMessage, "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Error)

            'remove invalid item
            myRecentProfile.RemoveAt(ItemIndex)
            ' The persisted list is rebuilt from the control's exported contents and saved, so the
            ' removed entry does not come back on the next start.
            UserConfiguration.Singleton().RecentProfile.Clear()
            UserConfiguration.Singleton().RecentProfile.AddRange(myRecentProfile.Export)
            UserConfiguration.Singleton().Save()

            Exit Sub
        End If

        ' OpenProfilePath is updated only when LoadProfile reports success.
        If LoadProfile(ItemName) Then
            UserConfiguration.Singleton().OpenProfilePath = Path.GetDirectoryName(ItemName)
        End If
    End Sub


    ''' <summary>
    ''' Asks for an output profile filename, with the filter built from
    ''' OutputProfile.SupportedFileType. It returns the path, or an empty string on cancel. The
    ''' chosen extension must match the filter type the user selected.
    ''' </summary>
    Private Function LaunchSaveOutputProfileDialog(Optional ByVal InitialDirectory As String = "", _
                                                   Optional ByVal InitialFilename As String = "") As String
        Dim myDialog As New System.Windows.Forms.SaveFileDialog
        myDialog.OverwritePrompt = True
        myDialog.Filter = FileType.AssembleFileDialogFilter(OutputProfile.SupportedFileType)
        myDialog.Title = "Save Output Profile"
        If IO.Directory.Exists(InitialDirectory) Then
            myDialog.InitialDirectory = InitialDirectory
        End If
        If Not String.IsNullOrEmpty(InitialFilename) Then
            myDialog.FileName = InitialFilename
        End If

        Dim myDialogResult As DialogResult = myDialog.ShowDialog(Me)

        If myDialogResult <> Windows.Forms.DialogResult.OK Then
            Return String.Empty
        Else
            Dim myFilename As String = myDialog.FileName
            Dim myExtension As String = Path.GetExtension(myFilename).ToLower.Remove(0, 1)
            ' FilterIndex is 1-based, so it is reduced by one to index the same list that built
            ' the filter, and the two must keep the same order. For example, picking the second
            ' filter reads Item(1). This extension has no dot, to match myExtension, which has its
            ' dot removed.
            Dim mySelectedExtension As String = OutputProfile.SupportedFileType.Item(myDialog.FilterIndex - 1).Extension.ToLower

            If Not myExtension = mySelectedExtension Then
                'file extension not valid
                Dim myMessageBoxResponse As DialogResult = MessageBox.Show( _
                    "The file cannot be saved." & vbCr & _
                    "Invalid filename specified.", _
                    "Save Profile Error", _
                    MessageBoxButtons.RetryCancel, _
                    MessageBoxIcon.Error)

                If myMessageBoxResponse = Windows.Forms.DialogResult.Cancel Then
                    Return String.Empty
                ElseIf myMessageBoxResponse = Windows.Forms.DialogResult.Retry Then
                    'force the user to close the dialog and restart
                    Return LaunchSaveOutputProfileDialog()
                End If
            End If

            Return myFilename
        End If
    End Function

    ''' <summary>
    ''' Asks for a filename for the graph image, with PNG as the only filter. It returns the path,
    ''' or an empty string on cancel or when the user cancels after an extension error.
    ''' </summary>
    Private Function LaunchGraphSaveDialog(Optional ByVal InitialDirectory As String = "", _
                                                   Optional ByVal InitialFilename As String = "") As String
        Dim myDialog As New System.Windows.Forms.SaveFileDialog
        myDialog.Title = "Save Profile Graph"

        Dim mySupportedFileType As New FileType("png", "PNG")
        myDialog.Filter = mySupportedFileType.FileDialogFilter

        If IO.Directory.Exists(InitialDirectory) Then
            myDialog.InitialDirectory = InitialDirectory
        End If

        If Not String.IsNullOrWhiteSpace(InitialFilename) Then
            myDialog.FileName = InitialFilename
        End If

        Dim myDialogResult As DialogResult = myDialog.ShowDialog(Me)

        If myDialogResult <> Windows.Forms.DialogResult.OK Then
            Return String.Empty
        Else
            Dim myFilename As String = myDialog.FileName
            Dim myExtension As String = Path.GetExtension(myFilename).ToLower

            ' Path.GetExtension keeps the dot, so one is added to the expected extension before
            ' comparing. For example, "graph.PNG" gives ".png", which matches.
            If Not myExtension = "." & mySupportedFileType.Extension.ToLower Then
                'file extension not valid
                Me.myMessageBoxMessage = _
                    "The file cannot be saved." & vbCr & _
                    "Invalid filename specified."
                Me.myMessageBoxTitle = "Save Profile Error"
                Me.myMessageBoxButtons = MessageBoxButtons.RetryCancel
                Me.myMessageBoxIcon = MessageBoxIcon.Error

                Dim myMessageBoxResponse As DialogResult = MessageBox.Show( _
                    Me.myMessageBoxMessage, _
                    Me.myMessageBoxTitle, _
                    Me.myMessageBoxButtons, _
                    Me.myMessageBoxIcon)

                If myMessageBoxResponse = Windows.Forms.DialogResult.Cancel Then
                    Return String.Empty
                ElseIf myMessageBoxResponse = Windows.Forms.DialogResult.Retry Then
                    'force the user to close the dialog and restart
                    Return LaunchGraphSaveDialog()
                End If
            End If

            Return myFilename
        End If
    End Function


    ''' <summary>
    ''' Renders the whole ZedGraph master pane to a bitmap and saves it. ImageSupport picks the
    ''' image format from the filename's extension. An empty or whitespace filename throws before
    ''' anything is rendered.
    ''' </summary>
    Private Sub SaveProfileGraphImage(ByVal Filename As String)
        If String.IsNullOrWhiteSpace(Filename) Then
            Throw New Exception("Filename cannot be empty.")
        End If

        Dim myBitmap As Bitmap = ZedGraphControl1.MasterPane.GetImage
        Dim myImageFormat As Imaging.ImageFormat = ImageSupport.ImageFilenameToImageFormat(Filename)
        myBitmap.Save(Filename, myImageFormat)
    End Sub


    ''' <summary>
    ''' Builds a graph title from the profile's file name without its folder or extension. A
    ''' non-empty prefix goes on a second line. For example, "abc.akx_profile" with prefix "P1"
    ''' gives "abc" followed by a line feed and "P1".
    ''' </summary>
    Private Function DeriveGraphTitle(ByVal ProfileFilename As String, ByVal PrefixName As String) As String
        Dim myTitle As String = Path.GetFileNameWithoutExtension(ProfileFilename)

        If PrefixName <> "" Then
            myTitle &= vbLf & PrefixName
        End If

        Return myTitle
    End Function

    ''' <summary>
    ''' The load dialog opens at the last folder a profile was successfully loaded from. That folder
    ''' is updated only when the new load succeeds.
    ''' </summary>
    Private Sub LoadToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadToolStripMenuItem.Click
        Dim myFilename As String = LaunchLoadDialog(String.Empty, UserConfiguration.Singleton.OpenProfilePath, "")

        If Not String.IsNullOrWhiteSpace(myFilename) Then
            If LoadProfile(myFilename) Then
                UserConfiguration.Singleton().OpenProfilePath = Path.GetDirectoryName(myFilename)
            End If
        End If
    End Sub

    Private Sub CloseToolStripMenuItem_Click_(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub TherMoireToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub CoolMoireToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Only a right click opens the output path menu, and it is positioned on the status strip
    ''' using the mouse coordinates from the event.
    ''' </summary>
    Private Sub tsslOutputPath_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles tsslOutputPath.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            myContextMenuStrip.Show(StatusStrip1, New Point(e.X, e.Y))
        End If
    End Sub

    ''' <summary>
    ''' The viewer to save is found through the sender: the menu item, then its owning context menu,
    ''' then the control that opened that menu. The viewer's name decides whether the phase or the
    ''' displacement save path runs.
    ''' </summary>
    Private Sub SaveImageAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim myViewer As AnnotateViewer = DirectCast(DirectCast(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AnnotateViewer)

        Dim myFilenameBase As String
        Dim myTemperature As String
        Dim myTime As String
        Dim myFilename As String

        'set the filename
        myTime = CInt(Me.TabControl1.SelectedTab.Text.Split(" "c)(0)).ToString("D5")
        myTemperature = Me.TabControl1.SelectedTab.Text.Split("("c)(1)
        myTemperature = CInt(myTemperature.Remove(myTemperature.Length - 3, 3)).ToString("F0")

        ' The default name starts with the first recent run name. Using the example above, with
        ' run name R it becomes "R_00120s(85C)".
        myFilenameBase = UserConfiguration.Singleton().RecentProfileRunName.Item(0) & "_" & myTime & "s(" & myTemperature & "C)"

        ' A viewer with any other name matches no case, so nothing is saved.
        Select Case myViewer.Name
            Case "annvwrPhase"
                myFilename = Me.LaunchPhaseImageSaveDialog(myFilenameBase, UserConfiguration.Singleton().OutputPath)
                If Not String.IsNullOrEmpty(myFilename) Then
                    SavePhaseImage(myFilename, DirectCast(myViewer, WorkspaceViewer).Image.GetBitmap())
                End If

            Case "annvwrDisplacement"
                myFilename = Me.LaunchDisplacementImageSaveDialog(myFilenameBase, UserConfiguration.Singleton().OutputPath)
                If Not String.IsNullOrEmpty(myFilename) Then
                    SaveDisplacementImage(myFilename, DirectCast(myViewer, WorkspaceViewer).Image.GetBitmap())
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Saves a phase image only as PNG. A missing filename or image throws ArgumentNullException,
    ''' and any other extension throws before anything is written.
    ''' </summary>
    Private Sub SavePhaseImage(ByVal Filename As String, ByVal Image As Image)
        If String.IsNullOrEmpty(Filename) Then Throw New ArgumentNullException("Filename")
        If Image Is Nothing Then Throw New ArgumentNullException("Image")

        'only PNG images saved
        If Path.GetExtension(Filename).ToLower <> ".png" Then
            Throw New Exception("Unsupported image file format *." & Path.GetExtension(Filename).ToLower)
        End If

        Dim myImageFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png
        Image.Save(Filename, myImageFormat)

    End Sub

    ''' <summary>
    ''' Shows a PNG-only save dialog, prefilled with the given name and folder. On Retry after a bad
    ''' extension, the dialog re-opens with the rejected name and its folder. When the dialog is not
    ''' confirmed, no Return runs, so the function yields Nothing, which the caller's IsNullOrEmpty
    ''' check treats the same as empty.
    ''' </summary>
    Private Function LaunchPhaseImageSaveDialog(ByVal InitialFilename As String, _
                                                Optional ByVal InitialDirectory As String = "") As String
        Dim myDialog As New System.Windows.Forms.SaveFileDialog
        myDialog.Title = "Save Phase Image"

        'Only png image format is supported for saving the phase image
        myDialog.Filter = "PNG Files (*.PNG)|*.png"
        myDialog.FileName = InitialFilename
        If Not String.IsNullOrEmpty(InitialDirectory) Then myDialog.InitialDirectory = InitialDirectory

        If myDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim myFilename As String = myDialog.FileName
            Dim myExtension As String = Path.GetExtension(myFilename).ToLower

            If myExtension <> ".png" Then
                Me.myMessageBoxMessage = _
                        "The file cannot be saved." & vbCr & "Invalid filename specified."

                Me.myMessageBoxTitle = "Save Phase Image Error"
                Me.myMessageBoxButtons = MessageBoxButtons.RetryCancel
                Me.myMessageBoxIcon = MessageBoxIcon.Error

                Dim myMessageBoxResponse As DialogResult = _
                    MessageBox.Show(Me.myMessageBoxMessage, _
                                    Me.myMessageBoxTitle, _
                                    Me.myMessageBoxButtons, _
                                    Me.myMessageBoxIcon)

                If myMessageBoxResponse = Windows.Forms.DialogResult.Cancel Then
                    Return String.Empty
                ElseIf myMessageBoxResponse = Windows.Forms.DialogResult.Retry Then
                    'force the user to close the dialog and restart
                    Return LaunchPhaseImageSaveDialog(myFilename, Path.GetDirectoryName(myFilename))
                End If
            End If

            Return myFilename
        End If

    End Function
    ''' <summary>
    ''' Saves a displacement image after checking its extension against SupportedImageFileType. It
    ''' then maps the extension to a format, and only .png and .jpg are mapped here.
    ''' </summary>
    Private Sub SaveDisplacementImage(ByVal Filename As String, ByVal Image As Image)
        If String.IsNullOrEmpty(Filename) Then Throw New ArgumentNullException("Filename")
        If Image Is Nothing Then Throw New ArgumentNullException("Image")

        Dim myImageFormat As Imaging.ImageFormat
        Dim myExtension As String
        Dim myExtensionSupported As Boolean = False
        ' The loop leaves myExtension set to the filename's lowercase extension, with its dot, for
        ' the Select below. If the list is empty, nothing matches and the unsupported-format
        ' exception is thrown.
        For Each item As FileType In SupportedImageFileType
            myExtension = Path.GetExtension(Filename).ToLower
            If myExtension = "." & item.Extension.ToLower Then
                myExtensionSupported = True
                Exit For
            End If
        Next

        If Not myExtensionSupported Then
            Throw New Exception("Unsupported image file format: *." & Path.GetExtension(Filename).ToLower)
        End If

        Select Case myExtension
            Case ".png"
                myImageFormat = Imaging.ImageFormat.Png
            Case ".jpg"
                myImageFormat = Imaging.ImageFormat.Jpeg

            Case Else
                'Other image extensions will not be handled this way.
                'New switch cases will be needed.
        End Select

        Image.Save(Filename, myImageFormat)

    End Sub

    ''' <summary>
    ''' Shows a save dialog whose filters come from SupportedImageFileType. It checks the typed
    ''' extension against the filter the user selected, and re-opens with the rejected name and its
    ''' folder on Retry.
    ''' </summary>
    Private Function LaunchDisplacementImageSaveDialog(ByVal InitialFilename As String, _
                                                       Optional ByVal InitialDirectory As String = "") As String
        Dim myDialog As New System.Windows.Forms.SaveFileDialog
        myDialog.Title = "Save Displacement Image"
        Dim myFilter As String
        For Each item As FileType In SupportedImageFileType
            ' Each type adds a "description|pattern|" pair, and the trailing pipe is trimmed next.
            ' For example, PNG and JPEG entries give "PNG Files (*.png)|*.png|JPEG Files
            ' (*.jpg)|*.jpg". Concatenating onto the unassigned string works because VB treats
            ' Nothing as empty here.
            myFilter &= item.Description & " Files (*." & item.Extension & ")|*." & item.Extension & "|"
        Next
        myFilter = myFilter.Remove(myFilter.Length - 1, 1)
        myDialog.Filter = myFilter
        myDialog.FileName = InitialFilename
        If Not String.IsNullOrEmpty(InitialDirectory) Then myDialog.InitialDirectory = InitialDirectory

        If myDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim myFilename As String = myDialog.FileName
            Dim myExtension As String = Path.GetExtension(myFilename).ToLower
            ' FilterIndex starts at 1, so it is reduced by one to index the list that built the
            ' filter. The dot is added because Path.GetExtension includes one.
            Dim mySelectedExtension As String = "." & SupportedImageFileType.Item(myDialog.FilterIndex - 1).Extension.ToLower

            If myExtension <> mySelectedExtension Then
                myMessageBoxMessage = _
                        "The file cannot be saved." & vbCr & "Invalid filename specified."

                myMessageBoxTitle = "Save Displacement Image Error"
                myMessageBoxButtons = MessageBoxButtons.RetryCancel
                myMessageBoxIcon = MessageBoxIcon.Error

                Dim myMessageBoxResponse As DialogResult = _
                    MessageBox.Show(myMessageBoxMessage, _
                                    myMessageBoxTitle, _
                                    myMessageBoxButtons, _
                                    myMessageBoxIcon)

                If myMessageBoxResponse = Windows.Forms.DialogResult.Cancel Then
                    Return String.Empty
                ElseIf myMessageBoxResponse = Windows.Forms.DialogResult.Retry Then
                    'force the user to close the dialog and restart
                    Return LaunchDisplacementImageSaveDialog(myFilename, Path.GetDirectoryName(myFilename))
                End If
            End If

            Return myFilename
        End If
    End Function

    ''' <summary>
    ''' Cancels the output path menu when no output folder has been stored in the label's Tag. This
    ''' way Open Folder is only offered when there is a folder to open.
    ''' </summary>
    Private Sub myContextMenuStrip_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Me.tsslOutputPath.Tag Is Nothing Then e.Cancel = True

    End Sub
    ''' <summary>
    ''' Opens the stored output folder in Explorer in a maximized window. It does nothing when no
    ''' folder has been stored in the Tag yet.
    ''' </summary>
    Private Sub OpenFolderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.tsslOutputPath.Tag Is Nothing Then
            'Open the output folder
            Misc.LaunchExplorer(CStr(Me.tsslOutputPath.Tag), FormWindowState.Maximized, "")
        End If

    End Sub

    Private Sub AlarmAcknowledgeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub annvwrCamera_MouseClick(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub lstTable_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ImageWindow_MouseDown(sender As Object, e As MouseEventArgs)

    End Sub

    ''' <summary>
    ''' Records that a camera context menu is opening by setting the form's ContextMenuVisible flag.
    ''' </summary>
    Private Sub ctxmnuCamera_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ContextMenuVisible = True
    End Sub

End Class
