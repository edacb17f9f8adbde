' Homes the machine's motion axes at startup or on request, shuts the program down, and also holds
' a few menu handlers and a default wafer recipe builder. InitiateHome asks the operator to
' confirm and enables the global keyboard hook. It then subscribes to driver events and starts
' asynchronous homing of the fringe axis and, for listed equipment, the part axis. The fields
' myFringeMotionSystem and myPartMotionSystem act as per-axis busy flags: each completion handler
' clears its own field, and HomeComplete runs once both are Nothing. Escape and the abort button
' reach the same HomeComplete through AbortHome.
Imports Velmerel.StudioControls
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.ImageType
Imports VelmeRel.Algorithms.RoiReference.ReferenceInput
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Graphing.OpenGL
Imports VelmeRel.License
Imports VelmeRel.Modbus
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports VelmeRel.Utility.unitsTemperature
Imports VelmeRel.Utility.unitsTemperature.temperature
Imports System.Threading
Imports VelmeRel.Utility.CS
Imports VelmeRel.PartTracking
Imports MouseKeyboardActivityMonitor

Partial Public Class frmMain
    Inherits Form

#Region " Members & Properties "

#End Region

#Region "Homing Sequence"
    ''' <summary>
    ''' Returns False when the operator declines homing where declining is allowed; paths that
    ''' cannot be declined end the whole process with End instead of returning. A True result means
    ''' homing has only been started: completion arrives later through the driver events wired
    ''' below.
    ''' </summary>
    Private Function InitiateHome(ByVal Owner As IWin32Window) As Boolean

        Dim MsgCaption As String = "Homing Sequence Confirmation"
        Dim MsgText As String
        ' The confirmation depends on the equipment. DFP and DIC let only internal-licence users
        ' skip homing. ISM must have its door closed and cannot skip. All other equipment may
        ' skip.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.DIC
                MsgText = "Optics will home to top of travel." + ControlChars.Cr + "Press OK to proceed or Cancel to "
                ' With the internal licence, Cancel returns False and the program keeps running
                ' without homing; without it, Cancel ends the program.
                If LicenseCheck.VelmeRel_Internal_License Then
                    MsgText += "skip."
                    If MessageBox.Show(Owner, MsgText, MsgCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.OK Then
                        Return False
                    End If
                Else
                    MsgText += "exit the program."
                    If MessageBox.Show(Owner, MsgText, MsgCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.OK Then
                        End
                    End If
                End If

            Case AnalysisEngine.Equipment_t.ISM
                'Verify door is closed
                Do While mIsmPlc.DoorOpen
                    If MessageBox.Show(Owner, "Close the ISM door to continue", "ISM Initialization Error", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.OK Then
                        End
                    End If
                Loop
                MsgText = "Grating will home to top of travel." + ControlChars.Cr + "Press OK to proceed or Cancel to exit the program."
                If MessageBox.Show(Owner, MsgText, MsgCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.OK Then
                    End
                End If

            Case Else
                ' This wording follows BasePlatform rather than Equipment, so a THERMoire1-based
                ' platform is told the sample support moves down while the others are told the
                ' grating moves up.
                Select Case AnalysisEngine.singleton.BasePlatform
                    Case AnalysisEngine.Equipment_t.THERMoire1
                        MsgText = "Sample support will home to bottom of travel and " + ControlChars.Cr + "return to the current position. Continue?"
                    Case Else
                        MsgText = "Grating will home to top of travel and " + ControlChars.Cr + "return to the current position. Continue?"
                End Select
                ' The empty Yes branch falls through to start homing; No returns False before any
                ' handler is attached or driver touched.
                If MessageBox.Show(Owner, MsgText, MsgCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Else
                    Return False
                End If
        End Select
        ' Enabled before homing starts so that Escape can reach AbortHome through
        ' myGlobalKeyboardHook_KeyDown; HomeComplete disables it again.
        myGlobalKeyboardHook.Enabled = True
        ' With no fringe driver, myFringeMotionSystem is not set here, so the part-axis handlers
        ' alone decide when HomeComplete runs.
        If DriverMgr.singleton.drv_fringe_motion.Driver IsNot Nothing Then
            myFringeMotionSystem = DriverMgr.singleton.drv_fringe_motion
            ' Handlers are attached before home_async so that an event raised as soon as homing
            ' starts is still received.
            AddHandler myFringeMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myFringeMotionSystem_RestoringPositionFromHomeLimit
            AddHandler myFringeMotionSystem.Driver.HomingSequenceComplete, AddressOf myFringeMotionSystem_HomingSequenceComplete
            DriverMgr.singleton.drv_fringe_motion.home_async()
        End If
        Select Case AnalysisEngine.singleton.Equipment
            ' Only the listed equipment also homes the part axis; for other equipment
            ' myPartMotionSystem is not set here and the fringe completion alone leads to
            ' HomeComplete.
            Case AnalysisEngine.Equipment_t.DIC, AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.DICSC, AnalysisEngine.Equipment_t.THERMoire3, AnalysisEngine.Equipment_t.SMART3D, AnalysisEngine.Equipment_t.ISM, AnalysisEngine.Equipment_t.THERMoire2
                myPartMotionSystem = DriverMgr.singleton.drv_part_motion
                AddHandler myPartMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myPartMotionSystem_RestoringPositionFromHomeLimit
                AddHandler myPartMotionSystem.Driver.HomingSequenceComplete, AddressOf myPartMotionSystem_HomingSequenceComplete
                DriverMgr.singleton.drv_part_motion.home_async()
        End Select
        Return True

    End Function
    ''' <summary>
    ''' Parameterless delegate used to marshal the four driver callbacks onto the form's thread with
    ''' Invoke.
    ''' </summary>
    Delegate Sub Delegate3()
    ''' <summary>
    ''' The driver raises this event, possibly from another thread; Invoke runs the handler on the
    ''' form's thread and blocks the caller until it returns.
    ''' </summary>
    Private Sub myFringeMotionSystem_HomingSequenceComplete()
        Me.Invoke(New Delegate3(AddressOf myFringeMotionSystem_HomingSequenceCompleteHandler))

    End Sub
    ''' <summary>
    ''' The Nothing guard lets a late completion pass without effect after AbortHome or HomeComplete
    ''' has cleared the field. Clearing this field first and then testing the part field means the
    ''' axis that finishes second calls HomeComplete. For example, if the fringe axis finishes while
    ''' the part axis is still homing, nothing more happens here; when the part axis finishes, its
    ''' handler sees the fringe field Nothing and completes.
    ''' </summary>
    Private Sub myFringeMotionSystem_HomingSequenceCompleteHandler()
        If myFringeMotionSystem Is Nothing Then Return
        RemoveHandler myFringeMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myFringeMotionSystem_RestoringPositionFromHomeLimit
        RemoveHandler myFringeMotionSystem.Driver.HomingSequenceComplete, AddressOf myFringeMotionSystem_HomingSequenceComplete
        myFringeMotionSystem = Nothing
        If myPartMotionSystem Is Nothing Then
            HomeComplete()
        End If
    End Sub
    Private Sub myFringeMotionSystem_RestoringPositionFromHomeLimit()
        Me.Invoke(New Delegate3(AddressOf myFringeMotionSystem_RestoringPositionFromHomeLimitHandler))

    End Sub
    ''' <summary>
    ''' Only this event is unsubscribed; the completion subscription stays until homing ends. While
    ''' the part axis is still homing, the status text is left unchanged.
    ''' </summary>
    Private Sub myFringeMotionSystem_RestoringPositionFromHomeLimitHandler()
        RemoveHandler myFringeMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myFringeMotionSystem_RestoringPositionFromHomeLimit
        If myPartMotionSystem Is Nothing Then
            ' ISM shows no return-to-position message.
            If AnalysisEngine.singleton.Equipment <> AnalysisEngine.Equipment_t.ISM Then
                ' A visible HomeDialog means homing was started from the running program;
                ' otherwise the splash from startup carries the status.
                If HomeDialog.Visible Then
                    HomeDialog.StatusText = "Returning to initial position... (Press ESC to abort)"
                Else
                    mySplash.Status = "Homing in progress... Returning to initial position (Press ESC to abort)"
                End If

            End If
        End If
    End Sub
    Private Sub myPartMotionSystem_HomingSequenceComplete()
        Me.Invoke(New Delegate3(AddressOf myPartMotionSystem_HomingSequenceCompleteHandler))

    End Sub
    ''' <summary>
    ''' Mirrors the fringe completion handler with the two axes swapped, so whichever axis finishes
    ''' second calls HomeComplete.
    ''' </summary>
    Private Sub myPartMotionSystem_HomingSequenceCompleteHandler()
        If myPartMotionSystem Is Nothing Then Return
        RemoveHandler myPartMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myPartMotionSystem_RestoringPositionFromHomeLimit
        RemoveHandler myPartMotionSystem.Driver.HomingSequenceComplete, AddressOf myPartMotionSystem_HomingSequenceComplete
        myPartMotionSystem = Nothing
        If myFringeMotionSystem Is Nothing Then
            HomeComplete()
        End If
    End Sub
    Private Sub myPartMotionSystem_RestoringPositionFromHomeLimit()
        Me.Invoke(New Delegate3(AddressOf myPartMotionSystem_RestoringPositionFromHomeLimitHandler))

    End Sub
    ''' <summary>
    ''' Mirrors the fringe restoring handler, changing the status only once the fringe axis is no
    ''' longer being tracked.
    ''' </summary>
    Private Sub myPartMotionSystem_RestoringPositionFromHomeLimitHandler()
        RemoveHandler myPartMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myPartMotionSystem_RestoringPositionFromHomeLimit
        If myFringeMotionSystem Is Nothing Then
            If AnalysisEngine.singleton.Equipment <> AnalysisEngine.Equipment_t.ISM Then
                If HomeDialog.Visible Then
                    HomeDialog.StatusText = "Returning to initial position... (Press ESC to abort)"
                Else
                    mySplash.Status = "Homing in progress... Returning to initial position (Press ESC to abort)"
                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Handler for the dialog's abort button: it closes the dialog itself and leaves stopping the
    ''' axes and all cleanup to AbortHome.
    ''' </summary>
    Private Sub HomeDialog_AbortHomeClick(ByVal sender As Object, ByVal e As System.EventArgs)
        HomeDialog.Close()
        AbortHome()
    End Sub
    ''' <summary>
    ''' Aborts only axes that are still tracked and whose driver reports homing unfinished, so an
    ''' axis that has already completed is not sent home_abort. HomeComplete then runs in every
    ''' case, so cleanup happens even when nothing needed aborting, and a completion already queued
    ''' finds its field Nothing and returns.
    ''' </summary>
    Private Sub AbortHome()
        If myFringeMotionSystem IsNot Nothing AndAlso Not DriverMgr.singleton.drv_fringe_motion.home_finished Then
            DriverMgr.singleton.drv_fringe_motion.home_abort()
        End If
        If myPartMotionSystem IsNot Nothing AndAlso Not DriverMgr.singleton.drv_part_motion.home_finished Then
            DriverMgr.singleton.drv_part_motion.home_abort()
        End If
        HomeComplete()
    End Sub
    ''' <summary>
    ''' Shared finish for normal completion and abort. It detaches any remaining driver handlers,
    ''' clears both busy fields and turns off the Escape hook. It then readies the ISM chuck pins
    ''' when a PLC exists and closes whichever window was covering the main form.
    ''' </summary>
    Private Sub HomeComplete()
        ' Either field can still be set when this is called from AbortHome, so the handlers are
        ' removed here as well as in the per-axis handlers.
        If myFringeMotionSystem IsNot Nothing Then
            RemoveHandler myFringeMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myFringeMotionSystem_RestoringPositionFromHomeLimit
            RemoveHandler myFringeMotionSystem.Driver.HomingSequenceComplete, AddressOf myFringeMotionSystem_HomingSequenceComplete
        End If
        If myPartMotionSystem IsNot Nothing Then
            RemoveHandler myPartMotionSystem.Driver.RestoringPositionFromHomeLimit, AddressOf myPartMotionSystem_RestoringPositionFromHomeLimit
            RemoveHandler myPartMotionSystem.Driver.HomingSequenceComplete, AddressOf myPartMotionSystem_HomingSequenceComplete
        End If
        myFringeMotionSystem = Nothing
        myPartMotionSystem = Nothing
        myGlobalKeyboardHook.Enabled = False
        ' Pins that are already initialized are extended only when they are not in the Extended
        ' state; uninitialized pins are homed with InitializeChuckPins and then extended. Progress
        ' goes to the splash status even when homing was started from the dialog.
        If Not mIsmPlc Is Nothing Then
            If mIsmPlc.PinsInitialized Then
                If mIsmPlc.PinState <> IsmPlc.PinStateValue.Extended Then
                    mySplash.Status = "Extending chuck pins..."
                    mIsmPlc.ExtendPins(True)
                    mySplash.Status = "Extending chuck pins...done"
                End If
            Else
                mySplash.Status = "Chuck pins homing in progress..."
                mIsmPlc.InitializeChuckPins()
                mySplash.Status = "Chuck pins homing in progress...done"
                mySplash.Status = "Extending chuck pins..."
                mIsmPlc.ExtendPins(True)
                mySplash.Status = "Extending chuck pins...done"
            End If
        End If
        ' A visible dialog means homing was started from the running program, so only the dialog
        ' is closed (Close ends its ShowDialog and enables the owner again, which Hide does not
        ' under Mono). Otherwise this is startup, and closing the splash reveals the main window.
        If HomeDialog.Visible Then
            HomeDialog.Close()
        Else
            CloseSplash()
        End If
        ' With a height control window present, MotionControl is asked to check again whether the
        ' axes are homed.
        If myHeightControl IsNot Nothing Then
            DirectCast(Globals.Singleton, Globals).MotionControl.CheckIfHomed()
        End If

    End Sub

    ''' <summary>
    ''' Delegate matching the KeyDown signature so that the hook event and its two arguments can be
    ''' passed through Invoke.
    ''' </summary>
    Delegate Sub Delegate8(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    ''' <summary>
    ''' The global hook may fire off the form's thread; the key is handled on the form's thread,
    ''' where AbortHome touches dialogs and drivers.
    ''' </summary>
    Private Sub myGlobalKeyboardHook_KeyDown(sender As Object, e As KeyEventArgs)
        Me.Invoke(New Delegate8(AddressOf myGlobalKeyboardHook_KeyDownHandler), {sender, e})
    End Sub

    ''' <summary>
    ''' Escape is the only key acted on. InitiateHome enables the hook and HomeComplete disables it,
    ''' so Escape aborts only while homing is under way.
    ''' </summary>
    Private Sub myGlobalKeyboardHook_KeyDownHandler(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                AbortHome()
        End Select
    End Sub
    ''' <summary>
    ''' Ends the startup phase: the splash goes away, the main form appears in the taskbar
    ''' maximized, and DFP, DIC and SMART4_5 start the idle watcher.
    ''' </summary>
    Private Sub CloseSplash()
        mySplash.Close()
        Me.ShowInTaskbar = True
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Select Case AnalysisEngine.singleton.Equipment
            ' These systems get a 15-minute idle entry named Projector Standby handled by
            ' ApplicationIdle_IdleAsync; the entry and handler are added before the watcher is
            ' enabled.
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.DIC, AnalysisEngine.Equipment_t.SMART4_5
                'Add Standby
                DirectCast(Globals.Singleton, Globals).ApplicationIdle.AddIdleTime(TimeSpan.Parse("00:15:00"), "Projector Standby")
                AddHandler DirectCast(Globals.Singleton, Globals).ApplicationIdle.IdleAsync, AddressOf ApplicationIdle_IdleAsync
                DirectCast(Globals.Singleton, Globals).ApplicationIdle.Enabled = True
        End Select
        ' The revealed main window's first focus opens the station's windows; where no window
        ' manager hands it the focus, it is given here once the start is over.
        BeginInvoke(New EventHandler(AddressOf frmMain_GotFocus), Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Steps Opacity from 0.01 to 0.99 over 99 steps, sleeping 2 ms and pumping messages each step.
    ''' The fade therefore takes at least about 0.2 s while the form keeps repainting, and it ends
    ''' just short of fully opaque.
    ''' </summary>
    Private Sub FadeForm(ByVal Form As Form)
        For loopA As Integer = 1 To 99
            Form.Opacity = loopA / 100
            System.Threading.Thread.Sleep(2)
            Windows.Forms.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Turns on double-buffered user painting, so all painting goes through the paint message and a
    ''' resize redraws the whole client area, which reduces flicker.
    ''' </summary>
    Private Sub frmPhaseImage_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim s As ControlStyles = ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or _
             ControlStyles.DoubleBuffer Or ControlStyles.UserPaint
        Me.SetStyle(s, True)
    End Sub

    ''' <summary>
    ''' Confirmation is skipped when AskConfirmation is False, as from myEStopForm_EndProgram_Click.
    ''' Past the prompt, the form is disabled and a label shown, hardware state and settings are
    ''' saved, and the engine is shut down. The method then ends the process, so it never returns.
    ''' </summary>
    Private Sub ExitApplication(ByVal AskConfirmation As Boolean)


        If AskConfirmation Then
            If Not MessageBox.Show("Are you sure you want to exit?" _
                        , Application.ProductName, MessageBoxButtons.YesNo, _
                                   MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then Return
        End If

        'show terminating label
        Me.Enabled = False
        Dim myLabel As New VelmeRel.Controls.AlwaysEnabledLabel()

        myLabel.Font = New System.Drawing.Font(myLabel.Font.FontFamily, 36)
        myLabel.AutoSize = True
        myLabel.Padding = New Padding(0, 0, 0, 2)

        myLabel.Text = "Shutting down..."
        Me.Controls.Add(myLabel)

        ' Centred horizontally in the client area and vertically on the form height; for example,
        ' a 1000-pixel-wide client and a 300-pixel-wide label put X at 350.
        Dim loc As New Drawing.Point With {.X = ClientSize.Width / 2 - myLabel.Width / 2, .Y = Me.Height / 2 - myLabel.Height / 2}
        myLabel.Location = loc
        myLabel.BringToFront()
        ' Refresh paints the label at once, because the shutdown work below runs on this thread
        ' and would otherwise keep it from being drawn.
        myLabel.Refresh()
        myLabel.Invalidate()


        ' Loader auxiliary power is switched off only for THERMoire2, and only when the module
        ' loader controls were initialized.
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.THERMoire2 AndAlso DirectCast(Globals.Singleton, Globals).ModuleLoaderControls.Initialized Then
            DriverMgr.singleton.drv_temperature_controller().loader_aux_power(False)

        End If

        If Not myDFPCameraForm Is Nothing Then
            ' Save the DFP ProjectorFramerate.
            Dim framerate As Double

            ' The framerate is 1,000,000 divided by the trigger driver's ExposureTime value; for
            ' example, 20000 gives 50.0, stored as 50 after CInt rounds.
            framerate = CDbl(1000000) / CDbl(DirectCast(DriverMgr.singleton.drv_camera_trigger(), IDriver).global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val)
            UserConfiguration.Singleton.DfpProjectorFramerate = CInt(framerate)
        End If

        ' Controllers of the exact base LensControl type are skipped; derived types pass the
        ' check. Presets, and the current preset when there is one, go into the configuration
        ' entry for the CameraLens location. Otherwise the previous LastState is kept.
        If Not Globals.Singleton().CameraLensControl Is Nothing AndAlso Not Globals.Singleton().CameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            ' OwnerController gives the configuration entry for this lens location; Presets and
            ' LastState are written into it here and saved later through
            ' LensControllerConfiguration.Save.
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.CameraLens)
            lController.Presets = Globals.Singleton().CameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().CameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            ' ShutDown comes after Presets and CurrentPreset have been read, because both are
            ' taken from the live controller.
            Globals.Singleton().CameraLensControl.ShutDown()
        End If

        ' The same save-and-shut-down steps repeat for the DFP camera, DFP projector and the four
        ' DIC camera lenses, each writing to its own LensLocation entry.
        If Not Globals.Singleton().DfpCameraLensControl Is Nothing AndAlso Not Globals.Singleton().DfpCameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.DfpCameraLens)
            lController.Presets = Globals.Singleton().DfpCameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DfpCameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DfpCameraLensControl.ShutDown()
        End If

        If Not Globals.Singleton().DfpProjectorLensControl Is Nothing AndAlso Not Globals.Singleton().DfpProjectorLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.DfpProjectorLens)
            lController.Presets = Globals.Singleton().DfpProjectorLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DfpProjectorLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DfpProjectorLensControl.ShutDown()
        End If

        ' Only the projector's absolute angle is kept, and it goes into the user configuration
        ' saved below rather than into the lens configuration.
        If Not Globals.Singleton().DfpProjectorPositionControl Is Nothing Then
            UserConfiguration.Singleton.DfpProjectorPositionAbsoluteAngle = Globals.Singleton().DfpProjectorPositionControl.AbsoluteAngle
        End If

        If Not Globals.Singleton().DicLeftCameraLensControl Is Nothing AndAlso Not Globals.Singleton().DicLeftCameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.LeftDicCameraLens)
            lController.Presets = Globals.Singleton().DicLeftCameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DicLeftCameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DicLeftCameraLensControl.ShutDown()
        End If

        If Not Globals.Singleton().DicRightCameraLensControl Is Nothing AndAlso Not Globals.Singleton().DicRightCameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.RightDicCameraLens)
            lController.Presets = Globals.Singleton().DicRightCameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DicRightCameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DicRightCameraLensControl.ShutDown()
        End If

        If Not Globals.Singleton().DicFrontCameraLensControl Is Nothing AndAlso Not Globals.Singleton().DicFrontCameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.FrontDicCameraLens)
            lController.Presets = Globals.Singleton().DicFrontCameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DicFrontCameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DicFrontCameraLensControl.ShutDown()
        End If

        If Not Globals.Singleton().DicBackCameraLensControl Is Nothing AndAlso Not Globals.Singleton().DicBackCameraLensControl.GetType() Is GetType(VelmeRel.LensController.LensControl) Then
            Dim lController As VelmeRel.LensController.LensControllerProperties = Globals.Singleton().LensControllerConfiguration.OwnerController(VelmeRel.LensController.LensControllerProperties.LensLocation.BackDicCameraLens)
            lController.Presets = Globals.Singleton().DicBackCameraLensControl.Presets
            Dim myLensState As VelmeRel.LensController.PresetManager.Preset
            myLensState = Globals.Singleton().DicBackCameraLensControl.CurrentPreset
            If Not myLensState Is Nothing Then
                lController.LastState = myLensState
            End If
            Globals.Singleton().DicBackCameraLensControl.ShutDown()
        End If

        ' Saved once, after every lens entry above has been updated, so all locations are written
        ' in a single save.
        If Not Globals.Singleton().LensControllerConfiguration Is Nothing Then
            Globals.Singleton().LensControllerConfiguration.Save()
        End If

        ' User settings, including the projector framerate and angle set above, are saved before
        ' the engine shuts down.
        SaveConfiguration()

        ' MotionControl is disabled only when a height control window exists.
        If myHeightControl IsNot Nothing Then
            DirectCast(Globals.Singleton, Globals).MotionControl.Enabled = False
        End If

        ' Allow the part tracking form to shutdown.
        'Ensure that part tracking is finished...
        If Not Globals.Singleton().PartTrackingForm Is Nothing Then
            Globals.Singleton().PartTrackingForm.ShutDown()
        End If

        'Close the dic camera form
        If Not myDICCameraForm Is Nothing Then
            ' The DIC focus indicator is shut down and released before the DIC camera form frees
            ' its resources.
            If Not mDicFocusIndicator Is Nothing Then
                Me.mDicFocusIndicator.ShutDown()
                Me.mDicFocusIndicator = Nothing
            End If
            myDICCameraForm.ReleaseResources()
        End If
        ' END program...
        AnalysisEngine.singleton().shutdown()
        ' The shutdown call only starts the engine's teardown. This loop pumps messages every 10
        ' ms until ShutdownComplete is True, with no time limit, and End then terminates the
        ' process.
        While AnalysisEngine.singleton.ShutdownComplete = False
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        End While
        End
    End Sub

    Private Sub SaveConfiguration()
        ' Save current configuration settings (All userconfig file members may be adjusted through settings.)
        UserConfiguration.Singleton.Save(myUserConfigFile)
    End Sub

#End Region


#Region "File Menu Operations"
    ''' <summary>
    ''' Evaluated each time the menu opens, so items added at run time count. The separator shows
    ''' only when the menu holds more than two items, and Save All is enabled only while at least
    ''' one image window is open.
    ''' </summary>
    Private Sub FileToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileToolStripMenuItem.DropDownOpening
        If FileToolStripMenuItem.DropDownItems.Count > 2 Then
            ToolStripSeparator2.Visible = True
        Else
            ToolStripSeparator2.Visible = False
        End If
        SaveAllToolStripMenuItem.Enabled = (ImageWindowCount() <> 0)
    End Sub

#End Region

#Region "Calibration"
    Private Sub CalibrateFringeValueToolStripMenuItem_Click(sender As Object, e As EventArgs)
        LaunchCalibrateFringeValueWizard()
    End Sub
    Private Sub CalibrateDAQFringeHeightToolStripMenuItem_Click(sender As Object, e As EventArgs)
        LaunchCalibrateDAQFringeHeightWizard()
    End Sub
    Private Sub LaunchCalibrateDAQFringeHeightWizard()
    End Sub


    Private Sub LaunchCalibrateFringeValueWizard()

    End Sub
#End Region

    ''' <summary>
    ''' Toggles the height control window: it is created on first use and shown if hidden. It is
    ''' hidden when it is the active MDI child, and otherwise only brought forward.
    ''' </summary>
    Private Sub HeightToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HeightToolStripMenuItem.Click
        If myHeightControl Is Nothing Then
            NewHeightControlWindow()
        End If
        ' This relies on NewHeightControlWindow having assigned myHeightControl when it was
        ' Nothing.
        If Not myHeightControl.Visible Then
            myHeightControl.Show()
            ' DoEvents lets the window finish showing before MotionControl is enabled.
            Application.DoEvents()
            ' On show, MotionControl is enabled for every equipment except DFP; on hide it is
            ' disabled for all.
            If AnalysisEngine.singleton.Equipment <> AnalysisEngine.Equipment_t.DFP Then
                DirectCast(Globals.Singleton, Globals).MotionControl.Enabled = True
            End If
        Else
            If (ActiveMdiChild Is myHeightControl) Then
                myHeightControl.Hide()
                Application.DoEvents()
                DirectCast(Globals.Singleton, Globals).MotionControl.Enabled = False
            Else
                myHeightControl.Activate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an ISM recipe with one centred wafer ROI that carries phase and displacement filters
    ''' and a coplanarity gauge. The same analysis serves as the on-demand recipe and as one or two
    ''' named manual measurements chosen by Measurements. Lengths are reported in microns with two
    ''' decimals.
    ''' </summary>
    Public Shared Function DefaultIsmRecipe(ByVal WaferType As frmIsmSettings.IsmSettings.WaferTypeValue, ByVal Measurements As frmIsmSettings.IsmSettings.MeasurementConfigurationValue, ByVal LRes As SizeF_w_length) As akx_recipe
        Dim AnalysisResolution As Size = DriverMgr.singleton.drv_camera().resolution
        Dim WaferTypeName As String
        WaferTypeName = WaferType.ToString()
        ' The wafer name is the enum name without underscores, cut just after "mm"; for example,
        ' _300mmCircle becomes 300mmCircle and then 300mm.
        WaferTypeName = WaferTypeName.Replace("_", String.Empty)
        If WaferTypeName.Contains("mm") Then
            WaferTypeName = WaferTypeName.Remove(WaferTypeName.IndexOf("mm") + 2)
        End If

        Dim lRecipe As akx_recipe = New akx_recipe
        Dim lAnalysis As New AnalysisRecipe
        lAnalysis.DataUnit = units.length.micron
        Dim lPhaseTable As New OutputConfigPhaseLayout
        lAnalysis.LocalOutputConfig.Add(lPhaseTable)
        Dim lDisplacementTable As New OutputConfigDisplacementLayout
        lAnalysis.LocalOutputConfig.Add(lDisplacementTable)


        ' Gauge template; the ROI receives its own AnalysisGaugeDefinition built from it.
        Dim CoplanarityGauge As New AnalysisGaugeDefinition("Coplanarity")

        Dim lROI As ROI
        Dim lROIShape As VelmeRel.Utility.Shape
        Dim ROISize As Int32
        Dim lROISize As Size

        Dim lROIPoint As Point
        ' ROISize holds the wafer size in millimetres, and the two circle types get the Circle
        ' shape.
        Select Case WaferType
            Case frmIsmSettings.IsmSettings.WaferTypeValue._200mmCircle
                lROIShape = VelmeRel.Utility.Shape.Circle
                ROISize = 200
            Case frmIsmSettings.IsmSettings.WaferTypeValue._300mmCircle
                ROISize = 300
                lROIShape = VelmeRel.Utility.Shape.Circle
            Case frmIsmSettings.IsmSettings.WaferTypeValue._340mmSquare
                ROISize = 340
        End Select
        ' Pixels per side are the wafer size in mm divided by the lateral resolution width in mm,
        ' and that value is used for both sides; for example, 300 mm at 0.25 mm gives 1200 pixels.
        lROISize = New Size(CInt(ROISize / UserConfiguration.Singleton.LateralResolution.Value.val_as(units.length.millimeter).Width), CInt(ROISize / UserConfiguration.Singleton.LateralResolution.Value.val_as(units.length.millimeter).Width))
        ' Centres the ROI on the camera resolution; for example, a 2048 by 2048 image and a
        ' 1200-pixel ROI give a top-left corner of (424, 424).
        lROIPoint = New Point(CInt(AnalysisResolution.Width / 2 - lROISize.Width / 2), CInt(AnalysisResolution.Height / 2 - lROISize.Height / 2))

        ' The rectangle is normalized against the camera resolution and named after the trimmed
        ' wafer name.
        lROI = New ROI(New NormalizedRectangleWithShape(WaferTypeName, lROIShape, New NormalizedRectangle(New Rectangle(lROIPoint, lROISize), AnalysisResolution)))
        lROI.LocalPhaseFilters.Add(New Filters.AKMPhase)
        lROI.LocalDisplacementFilters.Add(New Filters.MovingAverage)
        lROI.LocalDisplacementFilters.Add(New Filters.LSFRotate)

        lROI.LocalGauges.Add(New AnalysisGaugeDefinition(CoplanarityGauge, True))

        lAnalysis.Children.Add(lROI)
        lAnalysis.SetLengthGaugeUnit(units.length.micron)
        lAnalysis.SetLengthGaugePrecision(2)
        ' OnDemand and each manual measurement get a new AnalysisRecipe built from lAnalysis with
        ' ExactCopy, not lAnalysis itself.
        lRecipe.OnDemand = New AnalysisRecipe(lAnalysis, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.ExactCopy)
        Select Case Measurements
            Case frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOff
                lRecipe.InsertManualMeasurement(New AnalysisRecipe(lAnalysis, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.ExactCopy) With {.Name = "Vacuum Off"}, 0)
            Case frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOn
                lRecipe.InsertManualMeasurement(New AnalysisRecipe(lAnalysis, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.ExactCopy) With {.Name = "Vacuum On"}, 0)
            ' Vacuum On is inserted before Vacuum Off, both at position 0, so if that position
            ' means the front, Vacuum Off ends up first.
            Case frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOffThenVacuumOn
                lRecipe.InsertManualMeasurement(New AnalysisRecipe(lAnalysis, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.ExactCopy) With {.Name = "Vacuum On"}, 0)
                lRecipe.InsertManualMeasurement(New AnalysisRecipe(lAnalysis, VelmeRel.Recipe.AnalysisRecipeBase.CopyFilter.ExactCopy) With {.Name = "Vacuum Off"}, 0)
        End Select

        Return lRecipe

    End Function


    ''' <summary>
    ''' Handles EndProgram_Click from myEStopForm: the thermal profiler, when present, is cleaned up
    ''' first, then the program exits without asking for confirmation.
    ''' </summary>
    Private Sub myEStopForm_EndProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myEStopForm.EndProgram_Click
        If Not myThermalProfiler Is Nothing Then
            myThermalProfiler.CleanUp()
        End If
        ExitApplication(False)

    End Sub


#Region "Main Form Members & Properties & Subs and Events"

#End Region

#Region "Splash screen"


#End Region
End Class
