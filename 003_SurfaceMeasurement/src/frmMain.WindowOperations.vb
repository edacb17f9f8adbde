' Marshals engine and thermal-profiler events onto the main form's thread and turns them into UI
' changes: emergency-stop dialogs, failure messages, menu enabling and unloading after
' acquisition. Each engine event has two subs: the first calls Me.Invoke, and the second does the
' work on the UI thread. The thermal profiler window and the emergency-stop dialog are each kept
' in one field; the field is cleared when that window closes or hides, so the next request builds
' a new instance. The Window menu is rebuilt every time it opens from the current MDI children.
' Saving and closing run through SaveAllChildren, which the WM_CLOSE override also calls with Quit
' before the application exits.
Imports System.Reflection


Imports VelmeRel.Controls
Imports VelmeRel.Engine

Imports VelmeRel.Timing
Imports VelmeRel.LensControl
Imports DotImageLib
Imports System.Diagnostics.Eventing.Reader


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "EVENTS"

    ''' <summary>
    ''' Control.Invoke runs the handler on the thread that owns the form and blocks the raising
    ''' thread until the handler returns, so the handler can touch controls directly.
    ''' </summary>
    Private Sub Engine_WARNING_CLEAR(e As EventNoData)
        Me.Invoke(New EventMgr.WARNING_CLEAR_delegate(AddressOf Engine_WARNING_CLEAR_Handler), New Object() {e})
    End Sub

    Private Sub Engine_WARNING_CLEAR_Handler(e As EventNoData)
        Call WarningsCleared()
    End Sub

    ''' <summary>
    ''' Cuts the caption at the first " ***" and drops everything after it, so "Main ***" becomes
    ''' "Main"; a caption without the marker is left as it is. Enabled is set to True whatever the
    ''' caption holds, so this also re-enables a form that the DAQ handlers below disabled.
    ''' </summary>
    Private Sub WarningsCleared()
        Dim index As Integer
        index = Me.Text.IndexOf(" ***")
        If index > -1 Then
            Me.Text = Me.Text.Remove(index)
        End If
        Me.Enabled = True
    End Sub

    Private Sub Engine_ESTOP(e As EventEStop)
        Me.Invoke(New EventMgr.ESTOP_delegate(AddressOf Engine_ESTOP_Handler), New Object() {e})
    End Sub

    ''' <summary>
    ''' The global keyboard hook is turned off before ShowEstop, which can block in ShowDialog, so
    ''' the hook stays off while the dialog is up. Nothing here turns it back on.
    ''' </summary>
    Private Sub Engine_ESTOP_Handler(e As EventEStop)
        If myGlobalKeyboardHook.Enabled = True Then
            myGlobalKeyboardHook.Enabled = False
        End If

        ShowEstop(frmEStop.EStopMessageString(e.Messages))
    End Sub

    Private Sub Engine_ESTOP_CLEAR(e As EventNoData)
        Me.Invoke(New EventMgr.ESTOP_CLEAR_delegate(AddressOf Engine_ESTOP_CLEAR_Handler), New Object() {e})
    End Sub

    Private Sub Engine_ESTOP_CLEAR_Handler(e As EventNoData)
        HideEstop()
    End Sub

    Private Sub Engine_FAILURE(e As EventFailure)
        Me.Invoke(New EventMgr.FAILURE_delegate(AddressOf Engine_FAILURE_Handler), New Object() {e})
    End Sub

    ''' <summary>
    ''' While the engine's estop flag is set, failure messages are not shown, so they don't stack on
    ''' top of the emergency-stop dialog.
    ''' </summary>
    Private Sub Engine_FAILURE_Handler(e As EventFailure)
        If Engine.AnalysisEngine.singleton.estop = False Then
            MessageBox.Show(e.Msg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub
    ''' <summary>
    ''' The first call creates the dialog and shows it modally; a call made while the dialog already
    ''' exists only replaces its message. ShowDialog runs a nested message loop, so later marshalled
    ''' events such as ESTOP_CLEAR can still reach HideEstop while this call is blocked.
    ''' </summary>
    Public Sub ShowEstop(msg As String)
        Dim topmost = False

        If myEStopForm Is Nothing Then
            myEStopForm = New frmEStop(msg)
            ' On PS_600_THERMAL equipment the dialog is told not to poll estop conditions itself.
            If Engine.AnalysisEngine.singleton().Equipment = Engine.AnalysisEngine.Equipment_t.PS_600_THERMAL Then
                myEStopForm.PollEStopConditions = False
            End If
            topmost = True
        Else
            myEStopForm.Message = msg
        End If

        ' The alarm-acknowledge control appears only when a thermal source is configured and the
        ' base platform is one of the four listed. Because this step runs on every call, a later
        ' message update can also turn it on.
        If AnalysisEngine.singleton.ThermalSource <> AnalysisEngine.ThermalSource_t.NONE Then
            Select Case AnalysisEngine.singleton.BasePlatform
                Case AnalysisEngine.Equipment_t.PAX1000TSM, AnalysisEngine.Equipment_t.PAX1000TSMJ, AnalysisEngine.Equipment_t.GEN8, AnalysisEngine.Equipment_t.GEN8J
                    myEStopForm.AlarmAcknowledgeVisible = True
            End Select
        End If

        ' Only a newly created dialog is shown here; a dialog that already exists is already on
        ' screen from an earlier call.
        If topmost Then
            myEStopForm.TopMost = True
            myEStopForm.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Hiding a dialog shown with ShowDialog ends that modal call. Clearing the field makes the
    ''' next ShowEstop build a fresh dialog and show it again. If the dialog is not visible, the
    ''' field is left as it is.
    ''' </summary>
    Public Sub HideEstop()
        If myEStopForm IsNot Nothing AndAlso myEStopForm.Visible Then
            myEStopForm.Hide()
            myEStopForm = Nothing
        End If
    End Sub

    Private Sub ThermalProfiler_ERROR(e As EventProfileError)
        Me.Invoke(New EventMgr.PROFILE_ERROR_delegate(AddressOf Engine_ERROR_Handler), New Object() {e})
    End Sub

    Private Sub Engine_ERROR_Handler(e As EventProfileError)
    End Sub


    Private Sub ThermalProfiler_STEP(e As EventProfileStep)
        Me.Invoke(New EventMgr.PROFILE_STEP_delegate(AddressOf Engine_STEP_Handler), New Object() {e})
    End Sub

    Private Sub Engine_STEP_Handler(e As EventProfileStep)
    End Sub

    Private Sub ThermalProfiler_STOP(e As EventProfileStop)
        Me.Invoke(New EventMgr.PROFILE_STOP_delegate(AddressOf Engine_STOP_Handler), New Object() {e})
    End Sub
    Private Sub Engine_STOP_Handler(e As EventProfileStop)
    End Sub

    Private Sub ThermalProfiler_STATE_CHANGED(e As EventProfilerStateChanged)
        Me.Invoke(New EventMgr.PROFILER_STATE_CHANGED_delegate(AddressOf ThermalProfiler_STATE_CHANGED_Handler), New Object() {e})
    End Sub

    ''' <summary>
    ''' The main menu is enabled exactly when the profiler is not running. For the thermal equipment
    ''' variants only, the application-idle feature is turned off when the state becomes PAUSED or
    ''' one of the cycling states. It is turned on again only on entering INIT from one of those
    ''' states. For example, CYCLING_HOT to INIT re-enables it, while IDLE to INIT leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub ThermalProfiler_STATE_CHANGED_Handler(e As EventProfilerStateChanged)
        EnableMainMenu(Not Engine.ThermalProfiler.singleton.IsRunning)

        Select Case AnalysisEngine.singleton().Equipment
            Case Engine.AnalysisEngine.Equipment_t.PAX1000TSM_THERMAL,
                 Engine.AnalysisEngine.Equipment_t.PAX1000TSMJ_THERMAL,
                 Engine.AnalysisEngine.Equipment_t.PS_2000HT_THERMAL,
                 Engine.AnalysisEngine.Equipment_t.PS_2000_THERMAL,
                 Engine.AnalysisEngine.Equipment_t.GEN8_THERMAL,
                 Engine.AnalysisEngine.Equipment_t.GEN8J_THERMAL
                Select Case e.state
                    ' This case has no body on purpose. IDLE, DONE and ABORTING match it and leave
                    ' ApplicationIdle as it is.
                    Case VelmeRel.Engine.ThermalProfiler.State_t.IDLE,
                         VelmeRel.Engine.ThermalProfiler.State_t.DONE,
                         VelmeRel.Engine.ThermalProfiler.State_t.ABORTING
                    Case VelmeRel.Engine.ThermalProfiler.State_t.PAUSED,
                         VelmeRel.Engine.ThermalProfiler.State_t.CYCLING_HOT,
                         VelmeRel.Engine.ThermalProfiler.State_t.CYCLING_COLD
                        Globals.Singleton.ApplicationIdle.Enabled = False
                    Case VelmeRel.Engine.ThermalProfiler.State_t.INIT
                        Select Case e.last_state
                            Case VelmeRel.Engine.ThermalProfiler.State_t.CYCLING_COLD,
                                 VelmeRel.Engine.ThermalProfiler.State_t.CYCLING_HOT,
                                 VelmeRel.Engine.ThermalProfiler.State_t.PAUSED
                                Globals.Singleton.ApplicationIdle.Enabled = True
                        End Select
                End Select
        End Select

    End Sub

    Private Sub Engine_DAQ_RESULT(e As EventResult)
        Me.Invoke(New EventMgr.DAQ_RESULT_delegate(AddressOf Engine_DAQ_RESULT_Handler), New Object() {e})
    End Sub

    ''' <summary>
    ''' Unloads the part straight after a result, but only when the recipe has no TTSMJ
    ''' LoadUnloadPosition. When that key exists, the unload waits for DAQ_RESET_COMPLETE below.
    ''' Because the two conditions test opposite outcomes of ContainsChildKey, at most one of the
    ''' two handlers unloads for a given recipe.
    ''' </summary>
    Private Sub Engine_DAQ_RESULT_Handler(e As EventResult)
        If Globals.Singleton.TtsmMachineControls.Initialized _
                AndAlso Globals.Singleton.TtsmMachineControls.UnloadAfterAcquire _
                        AndAlso Not mRecipeTool.Recipe.AdditionalParameters.ContainsChildKey("TTSMJ", "LoadUnloadPosition") Then
            ' The form is disabled before Unload starts and stays disabled until something sets
            ' Enabled again, such as WarningsCleared.
            Me.Enabled = False
            Globals.Singleton.TtsmMachineControls.Unload()
        End If
    End Sub


    Private Sub Engine_DAQ_RESET_COMPLETE(e As EventNoData)
        Me.Invoke(New EventMgr.DAQ_RESET_COMPLETE_delegate(AddressOf Engine_DAQ_RESET_COMPLETE_Handler), New Object() {e})
    End Sub

    Private Sub Engine_DAQ_RESET_COMPLETE_Handler(e As EventNoData)
        If Globals.Singleton.TtsmMachineControls.Initialized _
                AndAlso Globals.Singleton.TtsmMachineControls.UnloadAfterAcquire _
                        AndAlso mRecipeTool.Recipe.AdditionalParameters.ContainsChildKey("TTSMJ", "LoadUnloadPosition") Then
            Me.Enabled = False
            ' Builds a length from the recipe's TTSMJ LoadUnloadPosition entry. The part is moved
            ' there, passing a fixed 160 mil length, before Unload is called, so the unload starts
            ' from the recipe's position.
            Dim db = New VelmeRel.Utility.Single_w_length(mRecipeTool.Recipe.AdditionalParameters("TTSMJ")("LoadUnloadPosition"))
            DriverMgr.singleton.drv_part_motion.abs_pos(db, New VelmeRel.Utility.Single_w_length(160, VelmeRel.Utility.units.length.mil))
            Globals.Singleton.TtsmMachineControls.Unload()
        End If
    End Sub

#End Region

#Region "THERMAL PROFILER"


    ''' <summary>
    ''' Unhooks itself and clears the field, so ShowThermalControlWindow creates a new profiler
    ''' window the next time it is called.
    ''' </summary>
    Private Sub myThermalProfiler_FormClosed(sender As Object, e As FormClosedEventArgs)
        RemoveHandler myThermalProfiler.FormClosed, AddressOf myThermalProfiler_FormClosed
        myThermalProfiler = Nothing
    End Sub

    ''' <summary>
    ''' Reuses the open profiler window or creates one. The IsDisposed test also catches a window
    ''' that was disposed without clearing the field. On every call the current recipe is pushed
    ''' into the window, and the window is maximised, brought forward and returned so the caller can
    ''' drive it further.
    ''' </summary>
    Public Function ShowThermalControlWindow() As frmThermalProfiler
        If myThermalProfiler Is Nothing OrElse myThermalProfiler.IsDisposed Then
            myThermalProfiler = New frmThermalProfiler
            AddHandler myThermalProfiler.FormClosed, AddressOf myThermalProfiler_FormClosed
        End If

        If mRecipeTool IsNot Nothing Then
            myThermalProfiler.RecipeTool = mRecipeTool
            ' UpdateRecipe runs before Recipe is read, so the profiler gets the recipe tool's
            ' latest edits rather than its last saved state.
            mRecipeTool.UpdateRecipe()
            myThermalProfiler.Recipe = mRecipeTool.Recipe
        End If


        myThermalProfiler.WindowState = FormWindowState.Maximized
        myThermalProfiler.BringToFront()
        myThermalProfiler.Show()
        Return myThermalProfiler
    End Function

#End Region

#Region "WINDOW OPERATIONS"

    ''' <summary>
    ''' Sets Enabled on each drop-down entry. The cast fails for entries that are not
    ''' ToolStripMenuItem, such as separators; the exception is caught, so those entries are skipped
    ''' and the loop goes on.
    ''' </summary>
    Private Sub EnableDropDownItems(ByVal ToolStripMenuItem As ToolStripMenuItem, ByVal Enabled As Boolean)
        For n As Int32 = 0 To ToolStripMenuItem.DropDownItems.Count - 1
            Try
                CType(ToolStripMenuItem.DropDownItems(n), ToolStripMenuItem).Enabled = Enabled
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' If neither camera form exists, the method returns and the items keep their earlier state.
    ''' When both exist, myCameraForm decides. Standard mode enables both items, AccuracyCheck
    ''' enables only Accuracy Check, and any other mode disables both. Accuracy Check is also
    ''' disabled while part tracking is enabled. For example, AccuracyCheck mode with tracking off
    ''' gives Accuracy on and Manage Gratings off.
    ''' </summary>
    Private Sub ToolsToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolsToolStripMenuItem.DropDownOpening
        If myCameraForm Is Nothing And myDFPCameraForm Is Nothing Then Return
        Dim bStandard, bAccuracy As Boolean
        If Not myCameraForm Is Nothing Then
            Select Case myCameraForm.Mode
                Case frmCamera.ModeValue.Standard
                    bStandard = True
                    bAccuracy = True
                Case frmCamera.ModeValue.AccuracyCheck
                    bAccuracy = True
            End Select
        ElseIf Not myDFPCameraForm Is Nothing Then
            Select Case myDFPCameraForm.Mode
                Case frmDFPCamera.ModeValue.Standard
                    bStandard = True
                    bAccuracy = True
                Case frmDFPCamera.ModeValue.AccuracyCheck
                    bAccuracy = True
            End Select
        End If

        Dim bPartTracking As Boolean = (Globals.Singleton.PartTrackingForm IsNot Nothing AndAlso Globals.Singleton.PartTrackingForm.PartTrackingEnabled)

        ' Each item is touched only if it is currently in the Tools menu.
        If ToolsToolStripMenuItem.DropDownItems.Contains(AccuracyCheckToolStripMenuItem) Then
            AccuracyCheckToolStripMenuItem.Enabled = bAccuracy And Not bPartTracking
        End If

        If ToolsToolStripMenuItem.DropDownItems.Contains(ManageGratingsToolStripMenuItem) Then
            ManageGratingsToolStripMenuItem.Enabled = bStandard
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the numbered window list each time the menu opens. First it removes the separator
    ''' from the last build and every item after it. Then, for each MDI child, a known caption
    ''' (compared in lower case) only bolds or unbolds its fixed menu item. Every other child gets a
    ''' numbered entry after a new separator, for example "&amp;1 Results", "&amp;2 Profile", where
    ''' "&amp;" makes the digit the keyboard mnemonic.
    ''' </summary>
    Private Sub WindowToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WindowToolStripMenuItem.DropDownOpening
        If Not mdiChildWindowListSeparator Is Nothing Then
            Dim n1 As Int32 = WindowToolStripMenuItem.DropDownItems.IndexOf(mdiChildWindowListSeparator)
            ' Items are removed from the end back to the separator's index, inclusive, so the
            ' indexes still to be removed do not shift.
            For n As Int32 = WindowToolStripMenuItem.DropDownItems.Count - 1 To n1 Step -1
                WindowToolStripMenuItem.DropDownItems.RemoveAt(n)
            Next
            mdiChildWindowListSeparator = Nothing
        End If

        Dim n2 As Int32 = 1
        For i As Int32 = 0 To MdiChildren.Length - 1
            Dim mdiChildForm As Form = MdiChildren(i)

            ' Select Case True takes the first case that matches, so order matters. A caption
            ' containing "camera" goes to the generic camera case unless the form is the global
            ' ScanningCamera instance, which then reaches the "scanning camera" case. The four
            ' height-style captions share HeightToolStripMenuItem, so when several are open, the
            ' last one checked sets its font.
            Select Case True
                Case mdiChildForm.Text.ToLower = "sample height", mdiChildForm.Text.ToLower = "grating height", mdiChildForm.Text.ToLower = "machine controls", mdiChildForm.Text.ToLower = "optics height"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        HeightToolStripMenuItem.Font = New Font(HeightToolStripMenuItem.Font, FontStyle.Bold)
                    Else
                        HeightToolStripMenuItem.Font = New Font(HeightToolStripMenuItem.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower.Contains("camera") AndAlso mdiChildForm IsNot Globals.Singleton.ScanningCamera
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        CameraToolStripMenuItem.Font = New Font(CameraToolStripMenuItem.Font, FontStyle.Bold)
                    Else
                        CameraToolStripMenuItem.Font = New Font(CameraToolStripMenuItem.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower.StartsWith("part tracking")
                    If tsmiPartTracking IsNot Nothing Then
                        If mdiChildForm Is Me.ActiveMdiChild Then
                            tsmiPartTracking.Font = New Font(tsmiPartTracking.Font, FontStyle.Bold)
                        Else
                            tsmiPartTracking.Font = New Font(tsmiPartTracking.Font, FontStyle.Regular)
                        End If
                    End If
                Case mdiChildForm.Text.ToLower = "simulation settings"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiSimulatedCameraSettings.Font = New Font(tsmiSimulatedCameraSettings.Font, FontStyle.Bold)
                    Else
                        tsmiSimulatedCameraSettings.Font = New Font(tsmiSimulatedCameraSettings.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "global metadata"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiMetadata.Font = New Font(tsmiMetadata.Font, FontStyle.Bold)
                    Else
                        tsmiMetadata.Font = New Font(tsmiMetadata.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "gauge result summary"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiGaugeResultSummary.Font = New Font(tsmiGaugeResultSummary.Font, FontStyle.Bold)
                    Else
                        tsmiGaugeResultSummary.Font = New Font(tsmiGaugeResultSummary.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "remote network connection"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiRemoteNetworkConnection.Font = New Font(tsmiRemoteNetworkConnection.Font, FontStyle.Bold)
                    Else
                        tsmiRemoteNetworkConnection.Font = New Font(tsmiRemoteNetworkConnection.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "machine status"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiIsmMachineStatus.Font = New Font(tsmiIsmMachineStatus.Font, FontStyle.Bold)
                    Else
                        tsmiIsmMachineStatus.Font = New Font(tsmiIsmMachineStatus.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "scanning camera"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiScanningCamera.Font = New Font(tsmiScanningCamera.Font, FontStyle.Bold)
                    Else
                        tsmiScanningCamera.Font = New Font(tsmiScanningCamera.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "lens control"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiLensControl.Font = New Font(tsmiLensControl.Font, FontStyle.Bold)
                    Else
                        tsmiLensControl.Font = New Font(tsmiLensControl.Font, FontStyle.Regular)
                    End If
                Case mdiChildForm.Text.ToLower = "projector position control"
                    If mdiChildForm Is Me.ActiveMdiChild Then
                        tsmiProjectorPositionControl.Font = New Font(tsmiProjectorPositionControl.Font, FontStyle.Bold)
                    Else
                        tsmiProjectorPositionControl.Font = New Font(tsmiProjectorPositionControl.Font, FontStyle.Regular)
                    End If

                Case Else
                    ' The separator is created only before the first numbered entry, so when every
                    ' child has a fixed item the list adds nothing.
                    If n2 = 1 Then
                        mdiChildWindowListSeparator = New ToolStripSeparator
                        WindowToolStripMenuItem.DropDownItems.Add(mdiChildWindowListSeparator)
                    End If

                    Dim t As ToolStripMenuItem
                    t = New ToolStripMenuItem("&" & n2.ToString & " " & mdiChildForm.Text, mdiChildForm.Icon.ToBitmap, AddressOf MDIchildWindowItem_Click)

                    ' Entries are created disabled while the engine is acquiring or moving, so
                    ' they can't activate another window then.
                    Select Case AnalysisEngine.singleton.state
                        Case AnalysisEngine.State_t.DAQ_ACTIVE,
                                AnalysisEngine.State_t.DAQ_MOVING

                            t.Enabled = False

                    End Select

                    ' The Tag carries the form so MDIchildWindowItem_Click can activate it.
                    t.Tag = mdiChildForm
                    WindowToolStripMenuItem.DropDownItems.Add(t)

                    If mdiChildForm Is Me.ActiveMdiChild Then
                        t.Font = New Font(t.Font, FontStyle.Bold)
                    End If

                    n2 += 1

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Counts MDI children whose lower-case caption is not one of the three fixed names and does
    ''' not contain "camera". The result starts at zero as the function's return variable. For
    ''' example, children "Camera" and "Result A" give 1. The MDI added and removed handlers use
    ''' this count to enable Close All.
    ''' </summary>
    Private Function ResultWindowCount() As Int32

        Dim mdiChildForm As Form
        For i As Int32 = 0 To MdiChildren.Length - 1
            mdiChildForm = MdiChildren(i)
            Select Case True
                Case mdiChildForm.Text.ToLower = "sample height", mdiChildForm.Text.ToLower = "grating height", mdiChildForm.Text.ToLower = "machine controls", mdiChildForm.Text.ToLower.Contains("camera")

                Case Else
                    ResultWindowCount += 1
            End Select
        Next

    End Function

    ''' <summary>
    ''' Uses exact type comparison, so only frmDICimages itself is counted and derived types are
    ''' not.
    ''' </summary>
    Private Function ImageWindowCount() As Int32
        For Each f As Form In MdiChildren
            If f.GetType Is GetType(frmDICimages) Then
                ImageWindowCount += 1
            End If
        Next
    End Function

    Private Sub SaveAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAllToolStripMenuItem.Click
        SaveAllChildren(mdiActionValue.Save)
    End Sub

    Private Sub CloseAllWindowsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseAllWindowsToolStripMenuItem.Click
        SaveAllChildren(mdiActionValue.Close)
    End Sub


    ''' <summary>
    ''' Offers for saving every frmDICimages child whose caption contains "*". Each one becomes a
    ''' pre-checked node whose Tag holds the window handle. Yes saves through each node in the
    ''' dialog's AllItems and then closes user windows; No only closes them; Cancel returns at once.
    ''' With no such windows, Close still closes user windows and Save does nothing. Quit always
    ''' ends in ExitApplication unless Cancel was chosen.
    ''' </summary>
    Private Sub SaveAllChildren(ByVal Action As mdiActionValue)
        Dim CancelDLG As VelmeRel.Controls.ICloseMultipleWindowsDialog = New VelmeRel.Controls.CloseMultipleWindowsDialog
        ' The default is Documents\Velmerel\Results when that folder exists, otherwise the
        ' Desktop.
        Dim DefaultDestinationFolder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), "Velmerel", "Results")
        If Not System.IO.Directory.Exists(DefaultDestinationFolder) Then
            DefaultDestinationFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        End If

        CancelDLG.DestinationFolder = DefaultDestinationFolder
        Dim SelectedWindowsToSave As List(Of String) = New List(Of String)
        Dim mdiChildForm As Form
        Dim whasn As WindowHandleAndShowCheckBox
        Dim KCIWinForm As frmDICimages

        ' The TreeView only holds the nodes handed to the dialog; it is never placed on a form
        ' here.
        Dim treeNodes As New System.Windows.Forms.TreeView
        treeNodes.ShowNodeToolTips = True

        Dim mdiNode As System.Windows.Forms.TreeNode
        For Each mdiChildForm In MdiChildren
            If mdiChildForm.GetType Is GetType(frmDICimages) Then
                KCIWinForm = CType(mdiChildForm, frmDICimages)
                ' The node text drops every "*", so "Image 3*" is offered, and later saved, as
                ' "Image 3".
                If KCIWinForm.Text.Contains("*") Then
                    mdiNode = treeNodes.Nodes.Add(KCIWinForm.Text.Replace("*", ""))
                    ' The handle lets a chosen node be matched back to its form after the dialog
                    ' closes, since node text may differ from the caption.
                    whasn = New WindowHandleAndShowCheckBox(KCIWinForm.Handle, True)
                    mdiNode.Checked = True
                    mdiNode.Tag = whasn
                End If
            End If
        Next

        If treeNodes.Nodes.Count > 0 Then
            Dim caption As String
            ' When quitting, Cancel is hidden, so the user can only save or discard before the
            ' application exits.
            Select Case Action
                Case mdiActionValue.Save
                    caption = "Save All Windows"
                    CancelDLG.CancelVisible = True

                Case mdiActionValue.Close
                    caption = "Close All Windows"
                    CancelDLG.CancelVisible = True

                Case mdiActionValue.Quit
                    caption = "Exiting " + Application.ProductName
                    CancelDLG.CancelVisible = False

            End Select

            Select Case CancelDLG.ShowDialog("Save the selected open items?", caption, MessageBoxDefaultButton.Button1, treeNodes.Nodes)
                Case DialogResult.Yes
                    For Each mdiNode In CancelDLG.AllItems
                        If mdiNode.Tag IsNot Nothing Then
                            If mdiNode.Tag.GetType Is GetType(WindowHandleAndShowCheckBox) Then
                                whasn = CType(mdiNode.Tag, WindowHandleAndShowCheckBox)
                                For Each mdiChildForm In MdiChildren
                                    ' Tool windows are never matched, so a handle that belongs to
                                    ' one is skipped.
                                    Select Case mdiChildForm.FormBorderStyle
                                        Case FormBorderStyle.FixedToolWindow, FormBorderStyle.SizableToolWindow

                                        Case Else
                                            If mdiChildForm.Handle = whasn.WindowHandle Then
                                                If mdiChildForm.GetType Is GetType(frmDICimages) Then
                                                    KCIWinForm = CType(mdiChildForm, frmDICimages)
                                                    KCIWinForm.SaveImages(mdiNode.Text, CancelDLG.DestinationFolder)
                                                End If
                                            End If
                                    End Select
                                Next
                            End If
                        End If
                    Next
                    ' For every action, including Save, both Yes and No end by closing every
                    ' non-tool child window.
                    CloseUserChildWindows()

                Case DialogResult.No
                    CloseUserChildWindows()

                Case DialogResult.Cancel
                    Exit Sub

            End Select

        Else
            If Action = mdiActionValue.Close Then CloseUserChildWindows()

        End If
        ' Reached after saving or closing and also when no windows were offered, so Quit always
        ' exits unless the dialog returned Cancel.
        If Action = mdiActionValue.Quit Then
            ExitApplication(False)
        End If

    End Sub

    ''' <summary>
    ''' MdiChildren returns a new array, so closing forms inside the loop does not disturb the
    ''' iteration. Tool-window border styles are left open.
    ''' </summary>
    Private Sub CloseUserChildWindows()
        Dim mdiForm As Form
        For Each mdiForm In MdiChildren
            Select Case mdiForm.FormBorderStyle
                Case FormBorderStyle.FixedToolWindow, FormBorderStyle.SizableToolWindow

                Case Else
                    mdiForm.Close()
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Catches WM_CLOSE before the base form sees it. Yes runs the quit flow and then passes the
    ''' message on, so the window closes. No swallows the message, so the window stays open.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_CLOSE As Integer = &H10

        Select Case m.Msg
            Case WM_CLOSE
                Dim stResult As DialogResult
                stResult = MessageBox.Show("Are you sure you want to Exit?", Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If stResult = DialogResult.Yes Then
                    SaveAllChildren(mdiActionValue.Quit)
                End If

                If stResult = DialogResult.Yes Then MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Depends on the Tag that WindowToolStripMenuItem_DropDownOpening stored on each numbered
    ''' entry.
    ''' </summary>
    Private Sub MDIchildWindowItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(CType(sender, System.Windows.Forms.ToolStripMenuItem).Tag, System.Windows.Forms.Form).Activate()
    End Sub

    ''' <summary>
    ''' Resumes the DIC camera's live view when the main form is activated, unless shutdown has
    ''' begun. frmMain_Deactivate suspends it again.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        If AnalysisEngine.singleton.ShutdownInitiated = False Then
            If Not myDICCameraForm Is Nothing Then
                myDICCameraForm.SuspendLiveView(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' CBool turns the count into True for any non-zero value, so Close All is enabled while at
    ''' least one result window is open.
    ''' </summary>
    Private Sub MdiClient_MDIChildAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs)
        CloseAllWindowsToolStripMenuItem.Enabled = CBool(ResultWindowCount())
    End Sub

    Private Sub MdiClient_MDIChildRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs)
        CloseAllWindowsToolStripMenuItem.Enabled = CBool(ResultWindowCount())
    End Sub

    ''' <summary>
    ''' Suspends live view while the main form is inactive; skipped once shutdown has begun, the
    ''' same as in frmMain_Activated.
    ''' </summary>
    Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        If AnalysisEngine.singleton.ShutdownInitiated = False Then
            If Not myDICCameraForm Is Nothing Then
                myDICCameraForm.SuspendLiveView(True)
            End If
        End If
    End Sub

#End Region

#Region "MENU STUFF"

    Private Sub tsmiEULA_Click(sender As Object, e As EventArgs) Handles tsmiEULA.Click
        LaunchEULA()
    End Sub

    ''' <summary>
    ''' The file name has no folder, so it is looked for relative to the process's current working
    ''' directory and opened through its file association.
    ''' </summary>
    Private Sub LaunchEULA()
        Const EULA As String = "Velmerel Software EULA.rtf"

        If IO.File.Exists(EULA) Then
            Process.Start(EULA)
        Else
            MessageBox.Show("EULA document not found.", "EULA Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub UserManualToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UserManualToolStripMenuItem.Click
        LaunchManual()
    End Sub

    Private Sub LaunchManual()
        ' The manual is looked for under Program Files at a fixed sub-path; if it is missing, an
        ' error box appears instead.
        Dim userGuidePath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Velmerel\User Manuals\Surface Measurement User Manual.pdf"

        If IO.File.Exists(userGuidePath) Then
            Process.Start(userGuidePath)
        Else
            MessageBox.Show("User Manual PDF document not found.", "Help Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub tsmiAOTA101Reference_Click(sender As Object, e As EventArgs)
        Dim referenceGuide = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Velmerel\User Manuals\Velmerel Optical Techniques and Analyses 101.pdf"

        If Not IO.File.Exists(referenceGuide) Then
            MessageBox.Show("'Velmerel Optical Techniques and Analyses 101' PDF document not found.", "Help Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Process.Start(referenceGuide)
        End If
    End Sub

    Private Sub tsmiThermalProfilerOpen_Click(sender As Object, e As EventArgs)
        OpenThermalProfiler()
    End Sub
    Private Sub OpenThermalProfiler()
        ShowThermalControlWindow()

    End Sub


    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        OpenAboutWindow()
    End Sub

    Private Sub OpenAboutWindow()
        Dim aboutBox As VelmeRel.Utility.IfrmSplash
        aboutBox = New VelmeRel.Utility.frmSplash(FormBorderStyle.FixedDialog, Me)
        Dim appVersion As Version = [Assembly].GetExecutingAssembly.GetName.Version
        aboutBox.Application = Me.Text
        aboutBox.Version = "Version " & appVersion.Major & "." & appVersion.Minor & "." & appVersion.Build
        aboutBox.StudioOrFrameworkLabelFormat = VelmeRel.Utility.frmSplash.LabelFormatValue.Framework
        aboutBox.Copyright = My.Application.Info.Copyright
        aboutBox.Icon = Me.Icon
        aboutBox.TopMost = True

        ' The literal 0473 is the integer 473, which gets a fixed status text. Other serials use
        ' the equipment name without underscores and a four-digit serial, so PS_2000_THERMAL with
        ' serial 12 shows "Running on PS2000THERMAL S/N 0012".
        If Engine.AnalysisEngine.singleton.EquipmentSerialNo = 0473 Then
            aboutBox.Status = "Running on PS600T S/N 0473"
        Else
            aboutBox.Status = "Running on " & Engine.AnalysisEngine.singleton.Equipment.ToString.Replace("_", "") & " S/N " & Engine.AnalysisEngine.singleton.EquipmentSerialNo.ToString("D4")
        End If

        aboutBox.ShowDialog()

    End Sub


#End Region

End Class
