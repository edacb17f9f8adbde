Imports MouseKeyboardActivityMonitor
Imports MouseKeyboardActivityMonitor.WinApi
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.LensController

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Program start"

    ''' <summary>
    ''' Builds the window and attaches the handlers of the form and of its MDI client area. The
    ''' station itself is started in frmMain_Load; its windows open on the first focus.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The main window stays minimized until CloseSplash. (ShowInTaskbar stays True: Mono
        ' rebuilds the window, and raises Load again, when it changes.)
        WindowState = FormWindowState.Minimized

        ' Enumerable.First throws when the form holds no MdiClient, so the designer must make this
        ' an MDI container. The client is kept in mMdiClient because Windows Forms exposes no
        ' property that returns it.
        mMdiClient = Controls.OfType(Of MdiClient)().First()
        ' MDI child forms are controls of the MdiClient, so ControlAdded and ControlRemoved fire
        ' as each child window is opened or closed.
        AddHandler mMdiClient.ControlAdded, AddressOf MdiClient_MDIChildAdded
        AddHandler mMdiClient.ControlRemoved, AddressOf MdiClient_MDIChildRemoved
        AddHandler mMdiClient.Click, AddressOf mMdiClient_Click

        AddHandler GotFocus, AddressOf frmMain_GotFocus
        AddHandler Activated, AddressOf frmMain_Activated
        AddHandler Deactivate, AddressOf frmMain_Deactivate
        AddHandler MdiChildActivate, AddressOf frmMain_MdiChildActivate
    End Sub

    ''' <summary>
    ''' The start: splash, log, engine of the configured station, user configuration and gratings,
    ''' the objects and menu items of the station, lens controllers, then homing. The splash closes
    ''' when homing completes (HomeComplete) or is declined.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim appVersion As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        mySplash = New VelmeRel.Utility.frmSplash(FormBorderStyle.None)
        mySplash.Application = Text
        mySplash.Version = "Version " & appVersion.Major & "." & appVersion.Minor & "." & appVersion.Build
        mySplash.StudioOrFrameworkLabelFormat = VelmeRel.Utility.frmSplash.LabelFormatValue.Framework
        mySplash.Copyright = My.Application.Info.Copyright
        mySplash.Icon = Icon
        ' The splash is shown before anything else starts, so each Status line below is visible
        ' while its step runs.
        mySplash.Show()

        mySplash.Status = "Initializing log..."
        ' The log must exist before the engine step, which writes the station line with
        ' LogFile.info.
        InitializeLog()

        mySplash.Status = "Starting the analysis engine..."
        ' The equipment type is read once here. Every later choice by station type uses this
        ' value, including the menus, the ISM PLC, the lens controllers and homing.
        Dim Equipment As AnalysisEngine.Equipment_t = AnalysisEngine.singleton.Equipment
        ' D4 pads the serial number to four digits, so serial 42 is logged as "0042".
        LogFile.info("SurfaceMeasurement", "Equipment: " & Equipment.ToString & " S/N " & AnalysisEngine.singleton.EquipmentSerialNo.ToString("D4"))
        ' The engine's warning, emergency-stop, failure, profiler and DAQ events go to this form's
        ' handlers. They are attached before the hardware steps below, so an event raised during
        ' those steps is handled.
        AddHandler EventMgr.singleton.WARNING, AddressOf Engine_WARNING
        AddHandler EventMgr.singleton.WARNING_CLEAR, AddressOf Engine_WARNING_CLEAR
        AddHandler EventMgr.singleton.ESTOP, AddressOf Engine_ESTOP
        AddHandler EventMgr.singleton.ESTOP_CLEAR, AddressOf Engine_ESTOP_CLEAR
        AddHandler EventMgr.singleton.FAILURE, AddressOf Engine_FAILURE
        AddHandler EventMgr.singleton.PROFILE_ERROR, AddressOf ThermalProfiler_ERROR
        AddHandler EventMgr.singleton.PROFILE_STEP, AddressOf ThermalProfiler_STEP
        AddHandler EventMgr.singleton.PROFILE_STOP, AddressOf ThermalProfiler_STOP
        AddHandler EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf ThermalProfiler_STATE_CHANGED
        AddHandler EventMgr.singleton.DAQ_RESULT, AddressOf Engine_DAQ_RESULT
        AddHandler EventMgr.singleton.DAQ_RESET_COMPLETE, AddressOf Engine_DAQ_RESET_COMPLETE

        ' The user files sit beside the log. A first start creates the configuration file with its
        ' defaults; Gratings.xml is written when the first grating is added.
        mySplash.Status = "Loading user configuration..."
        ' The per-user roaming folder holds UserConfiguration.xml and Gratings.xml.
        Dim UserFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Velmerel\Surface Measurement"
        myUserConfigFile = UserFolder & "\UserConfiguration.xml"
        ' The equipment's own properties are added before the first-start save and before the
        ' load, so both of those steps include them.
        UserConfiguration.Singleton.AddEquipmentSpecificProperties(Equipment)
        If Not IO.File.Exists(myUserConfigFile) Then SaveConfiguration()
        ' Load returns its warnings as strings. Each one is shown modally over the splash, and
        ' startup waits for OK before it goes on.
        For Each Warning As String In UserConfiguration.Singleton.Load(myUserConfigFile, Equipment)
            MessageBox.Show(mySplash, Warning, "Surface Measurement Initialization Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Next
        ' Only a missing gratings file is tolerated. Any other failure while loading it propagates
        ' out of Load.
        Try
            GratingCollection.Singleton.Load(UserFolder & "\Gratings.xml")
        Catch ex As IO.FileNotFoundException
            LogFile.info("SurfaceMeasurement", "No gratings defined yet (" & ex.Message & ")")
        End Try

        If Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000 Or Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500 Then
            SetCustomDIC3CameraResolution()
        End If
        myCameraResolution = DriverMgr.singleton.drv_camera.resolution

        mySplash.Status = "Initializing..."
        ' SavingAkxRecipe reaches UpdateRecipeExternals, which writes lens, scanner, metadata,
        ' autosave and ISM data into the recipe. RecipeSaved then removes the chuck reference data
        ' again.
        mRecipeTool = New RecipeTool()
        AddHandler mRecipeTool.RecipeLoading, AddressOf mRecipeTool_RecipeLoading
        AddHandler mRecipeTool.RecipeLoaded, AddressOf mRecipeTool_RecipeLoaded
        AddHandler mRecipeTool.RecipeEditorDialogClosed, AddressOf mRecipeTool_RecipeEditorDialogClosed
        AddHandler mRecipeTool.RegionLayoutChanged, AddressOf mRecipeTool_RegionLayoutChanged
        AddHandler mRecipeTool.RegionSelectionChanged, AddressOf mRecipeTool_RegionSelectionChanged
        AddHandler mRecipeTool.SavingAkxRecipe, AddressOf mRecipeTool_SavingAkxRecipe
        AddHandler mRecipeTool.RecipeSaved, AddressOf mRecipeTool_RecipeSaved

        ' The summary window is created next to the recipe tool but is not shown.
        ' tsmiGaugeResultSummary_Click relies on it existing whenever mRecipeTool is set.
        myGaugeResultSummaryWindow = New RecipeTool.GaugeResultTable()
        myGaugeResultSummaryWindow.MdiParent = Me
        ' Resetting the table also resets the on-demand acquisition index in RecipeProcessor.
        AddHandler myGaugeResultSummaryWindow.TableReset, AddressOf myGaugeResultSummaryWindow_TableReset

        mfrmMetadata = New frmMetadata()
        mfrmMetadata.MdiParent = Me
        ' The metadata settings take the user configuration's Metadata object itself, not a copy
        ' of its fields.
        mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
        ' Each value of UserMetadataProperty is read as Int32 and cast back to the enum to look up
        ' its recent ID list. Every metadata property therefore gets its own history.
        For Each recent_metadata As Int32 In [Enum].GetValues(GetType(AcquisitionInfo.UserMetadataProperty))
            mfrmMetadata.MetadataSettings.ImportIds(recent_metadata, UserConfiguration.Singleton.RecentIdList(CType(recent_metadata, AcquisitionInfo.UserMetadataProperty)))
        Next
        AddHandler mfrmMetadata.Deactivate, AddressOf mfrmMetadata_Deactivate
        AddHandler mfrmMetadata.FormClosing, AddressOf mfrmMetadata_FormClosing

        myRandom = New Random()
        HomeDialog = New frmHomeDialog()
        AddHandler HomeDialog.AbortHomeClick, AddressOf HomeDialog_AbortHomeClick
        ' The hook comes from MouseKeyboardActivityMonitor's global hooker. It reports key presses
        ' anywhere on the desktop, not only those sent to this minimized form.
        myGlobalKeyboardHook = New KeyboardHookListener(New GlobalHooker())
        AddHandler myGlobalKeyboardHook.KeyDown, AddressOf myGlobalKeyboardHook_KeyDown

        ' Idle, machine-control and loader events are attached on every station, whatever its
        ' equipment type.
        AddHandler Globals.Singleton.ApplicationIdle.TickAsync, AddressOf ApplicationIdle_TickAsync
        AddHandler Globals.Singleton.ApplicationIdle.ActivityAsync, AddressOf ApplicationIdle_ActivityAsync
        AddHandler Globals.Singleton.TtsmMachineControls.StartButtonStateChanged, AddressOf mTtsmMachineControls_StartButtonStateChanged
        AddHandler Globals.Singleton.TtsmMachineControls.EStopButtonStateChanged, AddressOf mTtsmMachineControls_EStopButtonStateChanged
        AddHandler Globals.Singleton.TtsmMachineControls.SampleLoaderMoveStart, AddressOf mTtsmMachineControls_SampleLoaderMoveStart
        AddHandler Globals.Singleton.TtsmMachineControls.SampleLoaderMoveEnd, AddressOf mTtsmMachineControls_SampleLoaderMoveEnd
        AddHandler Globals.Singleton.TtsmMachineControls.SampleLoaderSeekingUnloadPosition, AddressOf mTtsmMachineControls_SampleLoaderSeekingUnloadPosition
        AddHandler Globals.Singleton.ModuleLoaderControls.LoaderMoveStart, AddressOf mModuleLoaderControls_LoaderMoveStart
        AddHandler Globals.Singleton.ModuleLoaderControls.LoaderMoveEnd, AddressOf mModuleLoaderControls_LoaderMoveEnd
        AddHandler Globals.Singleton.ModuleLoaderControls.LoaderSeekingUnloadPosition, AddressOf mModuleLoaderControls_LoaderSeekingUnloadPosition

        ' Only real ISM equipment connects to the PLC. CreateMenuItems also treats SimulateISM as
        ' ISM, but a simulated station gets no PLC or machine-status window.
        If Equipment = AnalysisEngine.Equipment_t.ISM Then
            mySplash.Status = "Connecting to the ISM PLC..."
            mIsmPlc = Globals.Singleton.Ism_Plc
            ' The alarm, warning and status handlers are attached after Init returns, so they
            ' receive only changes raised after initialization.
            mIsmPlc.Init()
            AddHandler mIsmPlc.AlarmChanged, AddressOf mIsmPlc_AlarmChanged
            AddHandler mIsmPlc.WarningChanged, AddressOf mIsmPlc_WarningChanged
            AddHandler mIsmPlc.StatusChanged, AddressOf mIsmPlc_StatusChanged
            mfrmIsmMachineStatus = New frmIsmMachineStatus()
            mfrmIsmMachineStatus.MdiParent = Me
            AddHandler mfrmIsmMachineStatus.PlcReset, AddressOf mfrmIsmMachineStatus_PlcReset
        End If

        ' Menus are built before the lens controllers. The Lens Control item, added last,
        ' therefore follows the other Window items.
        CreateMenuItems(Equipment)

        mySplash.Status = "Initializing lens controllers..."
        ConfigureLensControllers(Equipment)

        ' Homing: the single-axis Misumi stations home their stage and return to the initial
        ' position; every other station asks, homes its axes and ends in HomeComplete.
        Select Case Equipment
            ' These three stations home through the single-axis Misumi controller. The completion
            ' handler is attached before Home is called, so the completion event cannot be missed.
            Case AnalysisEngine.Equipment_t.SingleAxisMotionStageMisumi, AnalysisEngine.Equipment_t.TriMeasureCurvatureStage, AnalysisEngine.Equipment_t.TriMeasureMultiCurvatureStage
                mySplash.Status = "Homing in progress..."
                AddHandler Globals.Singleton.SingleAxisMisumi.HomeSequenceComplete, AddressOf SingleAxisMisumi_HomeSequenceComplete
                Globals.Singleton.SingleAxisMisumi.Home()
            Case Else
                ' InitiateHome returning False means homing is not done, so the splash closes at
                ' once. A station with neither a fringe nor a part motion system has nothing to
                ' wait for, so HomeComplete runs directly. Otherwise the splash waits, showing the
                ' ESC prompt.
                If Not InitiateHome(mySplash) Then
                    CloseSplash()
                ElseIf myFringeMotionSystem Is Nothing And myPartMotionSystem Is Nothing Then
                    HomeComplete()
                Else
                    mySplash.Status = "Homing in progress... (Press ESC to abort)"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Creates the menu items whose handlers the other pieces hold, in the menu of their job, for
    ''' the stations that have that job.
    ''' </summary>
    Private Sub CreateMenuItems(ByVal Equipment As AnalysisEngine.Equipment_t)
        Dim DIC As Boolean = Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000 Or Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500
        ' The test uses the enum name, so every member whose name contains "dfp" in any case
        ' counts. DFP_AND_RESONANCE, for example, becomes "dfp_and_resonance" and matches.
        Dim DFP As Boolean = Equipment.ToString.ToLower.Contains("dfp")
        ' A simulated ISM station gets the same menus as a real one.
        Dim ISM As Boolean = Equipment = AnalysisEngine.Equipment_t.ISM Or Globals.Singleton.SimulateISM
        ' Stations whose camera window works through the recipe tool.
        Dim RecipeStation As Boolean = Not DIC And Not ISM

        ' File
        If RecipeStation Then
            ' The Recipe submenu goes to index 0, at the top of the File menu.
            tsmiNewRecipe = New ToolStripMenuItem("New", Nothing, AddressOf tsmiNewRecipe_Click)
            tsmiLoadRecipe = New ToolStripMenuItem("Load...", Nothing, AddressOf tsmiLoadRecipe_Click)
            tsmiSaveRecipe = New ToolStripMenuItem("Save...", Nothing, AddressOf tsmiSaveRecipe_Click)
            tsmiRecipe = New ToolStripMenuItem("Recipe")
            tsmiRecipe.DropDownItems.AddRange(New ToolStripItem() {tsmiNewRecipe, tsmiLoadRecipe, tsmiSaveRecipe})
            FileToolStripMenuItem.DropDownItems.Insert(0, tsmiRecipe)
        End If

        ' Tools
        Dim ToolsItems As New List(Of ToolStripItem)
        ' Home is offered on every station.
        tsmiHome = New ToolStripMenuItem("Home...", Nothing, AddressOf tsmiHome_Click)
        ToolsItems.Add(tsmiHome)
        If DFP Then
            tsmiMeasurementSettings = New ToolStripMenuItem("Measurement Settings...", Nothing, AddressOf tsmiMeasurementSettings_Click)
            ToolsItems.Add(tsmiMeasurementSettings)
        End If
        If RecipeStation Then
            tsmiAutosaveSettings = New ToolStripMenuItem("Autosave Settings...", Nothing, AddressOf tsmiAutosaveSettings_Click)
            tsmiRTAmode = New ToolStripMenuItem("RTA Mode", Nothing, AddressOf tsmiRTAmode_Click)
            ToolsItems.Add(tsmiAutosaveSettings)
            ToolsItems.Add(tsmiRTAmode)
        End If
        tsmiUtilizeGPUcores = New ToolStripMenuItem("Utilize GPU Cores", Nothing, AddressOf tsmiUtilizeGPUcores_Click)
        ' The checkmark starts from the GPU setting in effect at startup.
        tsmiUtilizeGPUcores.Checked = GPUSettings.EnableGPU
        ToolsItems.Add(tsmiUtilizeGPUcores)
        ' The separator's index is looked up again before each insert, so the items keep list
        ' order ahead of it. With the separator at index 2, Home goes to 2 and the next item to 3.
        For Each item As ToolStripItem In ToolsItems
            ToolsToolStripMenuItem.DropDownItems.Insert(ToolsToolStripMenuItem.DropDownItems.IndexOf(ToolStripSeparator3), item)
        Next

        ' Thermal Profiler, a menu of its own (EnableMainMenu treats it as one)
        If AnalysisEngine.singleton.supportsThermalProfiling() Then
            ' Ctrl+T opens the profiler. Its menu is placed just before the Window menu.
            tsmiThermalProfilerOpen = New ToolStripMenuItem("Open...", Nothing, AddressOf tsmiThermalProfilerOpen_Click)
            tsmiThermalProfilerOpen.ShortcutKeys = Keys.Control Or Keys.T
            tsmiThermalProfiler = New ToolStripMenuItem("T&hermal Profiler")
            tsmiThermalProfiler.DropDownItems.Add(tsmiThermalProfilerOpen)
            MenuStrip1.Items.Insert(MenuStrip1.Items.IndexOf(WindowToolStripMenuItem), tsmiThermalProfiler)
        End If

        ' Window
        tsmiMetadata = New ToolStripMenuItem("Metadata", Nothing, AddressOf tsmiMetadata_Click)
        WindowToolStripMenuItem.DropDownItems.Add(tsmiMetadata)
        tsmiGaugeResultSummary = New ToolStripMenuItem("Gauge Result Summary", Nothing, AddressOf tsmiGaugeResultSummary_Click)
        ' The Gauge Result Summary item starts disabled and hidden.
        tsmiGaugeResultSummary.Enabled = False
        tsmiGaugeResultSummary.Visible = False
        WindowToolStripMenuItem.DropDownItems.Add(tsmiGaugeResultSummary)
        ' Simulated camera settings are offered only on stations that are neither DIC nor DFP.
        If Not DIC And Not DFP Then
            tsmiSimulatedCameraSettings = New ToolStripMenuItem("Simulated Camera Settings", Nothing, AddressOf tsmiSimulatedCameraSettings_Click)
            WindowToolStripMenuItem.DropDownItems.Add(tsmiSimulatedCameraSettings)
        End If
        ' The projector's rotary stage (its serial number in the user configuration of a DFP station).
        If Equipment = AnalysisEngine.Equipment_t.Dfp AndAlso Not String.IsNullOrWhiteSpace(UserConfiguration.Singleton.DfpProjectorPositionController) Then
            ' Only Dfp equipment qualifies, not the DFP resonance variants. CLng throws if the
            ' stored serial number is not numeric, because the test above rejects only blank text.
            Globals.Singleton.DfpProjectorPositionControl = New frmProjectorPositionControl(CLng(UserConfiguration.Singleton.DfpProjectorPositionController))
            Globals.Singleton.DfpProjectorPositionControl.MdiParent = Me
            Globals.Singleton.DfpProjectorPositionControl.AbsoluteAngle = UserConfiguration.Singleton.DfpProjectorPositionAbsoluteAngle
            tsmiProjectorPositionControl = New ToolStripMenuItem("Projector Position Control", Nothing, AddressOf tsmiProjectorPositionControl_Click)
            WindowToolStripMenuItem.DropDownItems.Add(tsmiProjectorPositionControl)
        End If

        ' Help
        tsmiAOTA101Reference = New ToolStripMenuItem("Optical Techniques and Analyses 101", Nothing, AddressOf tsmiAOTA101Reference_Click)
        ' The reference item is placed directly after User Manual.
        HelpToolStripMenuItem.DropDownItems.Insert(HelpToolStripMenuItem.DropDownItems.IndexOf(UserManualToolStripMenuItem) + 1, tsmiAOTA101Reference)
    End Sub

    ''' <summary>
    ''' Builds the station's lens controls from the lens controller configuration file the user
    ''' configuration names (none: lenses without a controller), loads their presets and puts them
    ''' in the Lens Control window.
    ''' </summary>
    Private Sub ConfigureLensControllers(ByVal Equipment As AnalysisEngine.Equipment_t)
        ' Configuration stays Nothing when the user configuration names no file. The configure
        ' calls below still receive it and build lenses without a controller.
        Dim Configuration As LensControllerConfiguration = Nothing
        If Not String.IsNullOrWhiteSpace(UserConfiguration.Singleton.LensControllerConfigurationFile) Then
            ' The file is kept in the folder of the equipment, as the legacy conversion writes it.
            Dim FileFolder As String = "Surface Measurement"
            ' Unlike the user files, this file sits under the machine-wide CommonApplicationData
            ' folder. A Dfp station, for example, reads it from ...\Velmerel\DFP Surface
            ' Measurement\ followed by the file name.
            If Equipment = AnalysisEngine.Equipment_t.Dfp Then FileFolder = "DFP Surface Measurement"
            If Equipment = AnalysisEngine.Equipment_t.DicFrontBack Then FileFolder = "DIC Surface Measurement"
            Configuration = New LensControllerConfiguration(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\" & FileFolder & "\" & UserConfiguration.Singleton.LensControllerConfigurationFile)
            ' The configuration is published in Globals so other parts of the program can reach
            ' it.
            Globals.Singleton.LensControllerConfiguration = Configuration
        End If

        ' Focus values come from the part tracker (camera and DFP) or the DIC focus indicator. A lens
        ' whose controller did not start is a plain LensControl, which holds no presets.
        Dim CanCalculateFocus As Boolean = VelmeRel.PartTracking.PartTracker.ModelFinderLicensePresent
        Select Case Equipment
            ' DIC stations get a focus indicator. The camera group decides which lens pairs are
            ' built, and All builds all four.
            Case AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000, AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500
                mDicFocusIndicator = New VelmeRel.PartTracking.FocusIndicator()
                Dim Group As ICameraDriver.DICCameraGroupEnum = DriverMgr.singleton.drv_camera().DICCameraGroup
                If Group = ICameraDriver.DICCameraGroupEnum.LeftRight Or Group = ICameraDriver.DICCameraGroupEnum.All Then
                    ConfigureDicLensController(Configuration, ICameraDriver.DICCameraLocationEnum.Left, True)
                    ConfigureDicLensController(Configuration, ICameraDriver.DICCameraLocationEnum.Right, True)
                    If Configuration IsNot Nothing Then
                        ' The test is an exact type test. Presets are loaded only for a lens whose
                        ' control became a controller-specific subclass, and only when a
                        ' configuration exists.
                        If Globals.Singleton.DicLeftCameraLensControl.GetType() IsNot GetType(LensControl) Then LoadLensControllerPresets(EquipmentLensController.LeftDicCamera)
                        If Globals.Singleton.DicRightCameraLensControl.GetType() IsNot GetType(LensControl) Then LoadLensControllerPresets(EquipmentLensController.RightDicCamera)
                    End If
                End If
                If Group = ICameraDriver.DICCameraGroupEnum.FrontBack Or Group = ICameraDriver.DICCameraGroupEnum.All Then
                    ConfigureDicLensController(Configuration, ICameraDriver.DICCameraLocationEnum.Front, True)
                    ConfigureDicLensController(Configuration, ICameraDriver.DICCameraLocationEnum.Back, True)
                    If Configuration IsNot Nothing Then
                        If Globals.Singleton.DicFrontCameraLensControl.GetType() IsNot GetType(LensControl) Then LoadLensControllerPresets(EquipmentLensController.FrontDicCamera)
                        If Globals.Singleton.DicBackCameraLensControl.GetType() IsNot GetType(LensControl) Then LoadLensControllerPresets(EquipmentLensController.BackDicCamera)
                    End If
                End If
            Case Else
                ' This is the same name test as the DFP flag in CreateMenuItems.
                If Equipment.ToString.ToLower.Contains("dfp") Then
                    ' The DFP lenses need their configuration; without one they stay unset.
                    If Configuration IsNot Nothing Then
                        ConfigureDfpLensController(Configuration, frmDFPCamera.DfpComponent.Camera, CanCalculateFocus)
                        ' The projector lens never calculates focus, whatever the license allows.
                        ConfigureDfpLensController(Configuration, frmDFPCamera.DfpComponent.Projector, False)
                        LoadLensControllerPresets(EquipmentLensController.DfpCamera)
                        LoadLensControllerPresets(EquipmentLensController.DfpProjector)
                    End If
                Else
                    ' Shadow moiré stations build their lens even without a configuration. Presets
                    ' then load only under the conditions on the next line.
                    ConfigureShadowMoireLensController(Configuration, CanCalculateFocus)
                    If Configuration IsNot Nothing AndAlso Globals.Singleton.CameraLensControl.GetType() IsNot GetType(LensControl) Then LoadLensControllerPresets(EquipmentLensController.ShadowMoireCamera)
                End If
        End Select

        ' Only non-null controls are collected. Contains skips a control already listed, so one
        ' object held by two globals appears once.
        Dim LensControls As New List(Of LensControl)
        For Each l As LensControl In {Globals.Singleton.CameraLensControl, Globals.Singleton.DfpCameraLensControl, Globals.Singleton.DfpProjectorLensControl,
                                     Globals.Singleton.DicLeftCameraLensControl, Globals.Singleton.DicRightCameraLensControl,
                                     Globals.Singleton.DicFrontCameraLensControl, Globals.Singleton.DicBackCameraLensControl}
            If l IsNot Nothing AndAlso Not LensControls.Contains(l) Then LensControls.Add(l)
        Next
        ' Without any lens control there is no Lens Control window and no menu item.
        If LensControls.Count = 0 Then Exit Sub

        frmLensControlWindow = New frmLensControl()
        frmLensControlWindow.Text = "Lens Control"
        frmLensControlWindow.MdiParent = Me
        Dim Top As Integer
        ' The controls are stacked with no gap, each starting at the previous one's Bottom.
        ' Heights of 120 and 90, for example, put the second control at y = 120 and leave Top at
        ' 210.
        For Each l As LensControl In LensControls
            l.Location = New Point(0, Top)
            frmLensControlWindow.Controls.Add(l)
            Top = l.Bottom
        Next
        ' The window is as wide as its widest control and as tall as the stack.
        frmLensControlWindow.ClientSize = New Size(LensControls.Max(Function(l) l.Width), Top)
        tsmiLensControl = New ToolStripMenuItem("Lens Control", Nothing, AddressOf tsmiLensControl_Click)
        ' The Lens Control menu item exists only when the window was built.
        WindowToolStripMenuItem.DropDownItems.Add(tsmiLensControl)
    End Sub

#End Region

End Class
