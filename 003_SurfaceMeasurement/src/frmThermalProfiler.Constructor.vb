Imports VelmeRel.Utility
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports Atalasoft.Annotate.UI
Imports VelmeRel.ThermalProfile.Utility
Imports Velmerel.StudioControls
Imports VelmeRel.Utility.VB

Partial Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

    Private myStatusStripTooltip As New System.Windows.Forms.ToolTip
    Private HotColor As Color = Color.FromArgb(255, 70, 60)
    Private ColdColor As Color = Color.FromArgb(90, 120, 255)

    ''' <summary>
    ''' Builds the whole form after the designer controls exist, because nearly every later step
    ''' adds to or resizes controls that InitializeComponent creates, such as TableLayoutPanel1,
    ''' StatusStrip1 and the Tools and File menus. Much of the layout depends on
    ''' AnalysisEngine.singleton: Equipment decides between the DIC camera tabs and the live, phase
    ''' and displacement views, and BasePlatform decides the thermal source icon, cooling menu
    ''' items, power output indices and the heater status text. The form is shown partway through,
    ''' before the tab context menu and status strip additions are finished.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        mProfileGaugesCalculationFrequency = 20

        ' These lists start empty. PowerOutIndicies is filled further down according to the base
        ' platform, and in one case it can stay empty.
        PowerOutIndicies = New List(Of Integer)
        mActionTooltip = New System.Windows.Forms.ToolTip
        mAutomatedProfileActions = New List(Of AutomatedActionValue)

        ' Both tables are set up before the split container below takes mDataGridView and
        ' dgvProfileGauges as its two panels.
        InitializeTable()
        InitializeProfileGaugeTable()

        ' The main grid goes in the top panel and the profile gauge grid in the bottom one, with a
        ' horizontal splitter.
        mSplcDataGridViews = New Windows.Forms.SplitContainer
        mSplcDataGridViews.Panel1.Controls.Add(mDataGridView)
        mSplcDataGridViews.Panel2.Controls.Add(dgvProfileGauges)

        mSplcDataGridViews.Dock = Windows.Forms.DockStyle.Fill
        TableLayoutPanel1.Controls.Add(mSplcDataGridViews, 1, 0)
        mSplcDataGridViews.Orientation = Windows.Forms.Orientation.Horizontal
        ' The gauge grid starts collapsed, so only the main grid fills cell (1, 0) of
        ' TableLayoutPanel1 until Panel2 is shown again.
        mSplcDataGridViews.Panel2Collapsed = True
        mSplcDataGridViews.IsSplitterFixed = True

        ctxmnuColumnHeader = New System.Windows.Forms.ContextMenuStrip
        ' The click handler is passed to the ToolStripMenuItem constructor, so no separate
        ' AddHandler is needed for these menu items.
        tsmiRenameThermocouple = New System.Windows.Forms.ToolStripMenuItem("Rename...", Nothing, AddressOf tsmiRenameThermocouple_Click)
        ctxmnuColumnHeader.Items.Add(tsmiRenameThermocouple)
        tsmiRenameThermocoupleSeparator = New System.Windows.Forms.ToolStripSeparator
        ctxmnuColumnHeader.Items.Add(tsmiRenameThermocoupleSeparator)
        tsmiShowAllInfoColumns = New System.Windows.Forms.ToolStripMenuItem("Show All Info Columns", Nothing, AddressOf tsmiShowAllInfoColumns_Click)
        tsmiHideAllInfoColumns = New System.Windows.Forms.ToolStripMenuItem("Hide All Info Columns", Nothing, AddressOf tsmiHideAllInfoColumns_Click)
        ctxmnuColumnHeader.Items.Add(tsmiShowAllInfoColumns)
        ctxmnuColumnHeader.Items.Add(tsmiHideAllInfoColumns)
        ' This trailing separator stays at the end of the header menu, after the show and hide
        ' items.
        ctxmnuColumnHeader.Items.Add(New System.Windows.Forms.ToolStripSeparator)

        tsmiManualMode = New ToolStripMenuItem("Manual Mode", Nothing, AddressOf tsmiManualMode_Click)
        ' Inserting at index 0 puts Manual Mode at the top of the Tools drop-down, ahead of any
        ' designer items.
        ToolsToolStripMenuItem.DropDownItems.Insert(0, tsmiManualMode)

        ' All six events of the manual controls are wired before their panel is added to the form.
        ' The panel then starts hidden and takes up no room until it is made visible.
        myManualProfileControls = New ManualProfileControls
        AddHandler myManualProfileControls.StartProfiling, AddressOf myManualProfileControls_StartProfiling
        AddHandler myManualProfileControls.StopProfiling, AddressOf myManualProfileControls_StopProfiling
        AddHandler myManualProfileControls.SetpointChanged, AddressOf myManualProfileControls_SetpointChanged
        AddHandler myManualProfileControls.AcquisitionRequested, AddressOf myManualProfileControls_AcquisitionRequested
        AddHandler myManualProfileControls.QueueAcquisitionAtSetpoint, AddressOf myManualProfileControls_QueueAcquisitionAtSetpoint
        AddHandler myManualProfileControls.CancelQueuedAcquisitionAtSetpoint, AddressOf myManualProfileControls_CancelQueuedAcquisitionAtSetpoint
        myManualProfileControls.Panel.BackColor = Color.AliceBlue
        Controls.Add(myManualProfileControls.Panel)
        myManualProfileControls.Panel.Visible = False

        pbarAnalysisProgress = New AdvancedProgressBar
        pbarAnalysisProgress.Width = 200

        OutputWriters = New List(Of OutputWriter)

        lblProfileLoading = New Label
        lblProfileLoading.AutoSize = True
        lblProfileLoading.Visible = False
        ' Only the size changes to 24, and the family is kept from the label's default font. The
        ' label is hidden and auto-sized, so it has no effect on layout until it is shown.
        lblProfileLoading.Font = New Drawing.Font(lblProfileLoading.Font.FontFamily, 24)
        Controls.Add(lblProfileLoading)

        ' The parameterless Mutex constructor creates an unnamed mutex that the calling thread
        ' does not own at first.
        AnalysisEndMutex = New Threading.Mutex

        Dim myStopwatchTimer As New VelmeRel.Timing.StopwatchTimer

        ' The splash gets the form's current Text as its application name, which at this point is
        ' the caption set by InitializeComponent.
        mySplash = New frmSplash(Windows.Forms.FormBorderStyle.None)
        mySplash.ShowInTaskbar = False
        mySplash.Application = Text

        ' Only Major, Minor and Build of the executing assembly's version are shown, and the
        ' revision is left out.
        With Reflection.Assembly.GetExecutingAssembly().GetName().Version
            mySplash.Version = "Version " & .Major & "." & .Minor() & "." & .Build
        End With

        mySplash.StudioOrFrameworkLabelFormat = frmSplash.LabelFormatValue.Framework
        mySplash.Copyright = My.Application.Info.Copyright
        mySplash.TopMost = True
        ' The splash is shown topmost, and DoEvents lets it paint before the status text is set
        ' and the constructor waits on the stopwatch timer. It is closed right after that wait, so
        ' it is gone before the rest of the form is built.
        mySplash.Show()
        Application.DoEvents()
        mySplash.Status = "Initializing components..."
        myStopwatchTimer.Wait(2000, False)
        mySplash.Close()

        'Create Velmerel Folder in My Documents (if it doesn't exist)
        Dim DirectoryPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Velmerel"
        ' Each level is checked and created in turn: Velmerel, then Thermal Profiler, then
        ' Profiles. DirectoryPath ends as the Profiles folder, which the sample file check below
        ' relies on.
        If Not System.IO.Directory.Exists(DirectoryPath) Then
            System.IO.Directory.CreateDirectory(DirectoryPath)
        End If
        DirectoryPath &= "\Thermal Profiler"
        If Not System.IO.Directory.Exists(DirectoryPath) Then
            System.IO.Directory.CreateDirectory(DirectoryPath)
        End If
        DirectoryPath &= "\Profiles"
        If Not System.IO.Directory.Exists(DirectoryPath) Then
            System.IO.Directory.CreateDirectory(DirectoryPath)
        End If

        ' The embedded sample profile is written only when no file of that name exists yet, so a
        ' copy that is already in the folder is never overwritten.
        If Not System.IO.File.Exists(DirectoryPath & "\Sample.akx_profile") Then
            Misc.SaveEmbeddedResourceToFile(Reflection.Assembly.GetExecutingAssembly, "SurfaceMeasurement.Sample.akx_profile", DirectoryPath & "\Sample.akx_profile")
        End If

        annvwrDisplacement = New List(Of AnnotateViewer)

        ' The Options item is added for IR_CP on any license, and for IR_HT only with the internal
        ' license. The result of Add is cast because DropDownItems.Add returns a ToolStripItem.
        ' The item is also given a Name so that it can be looked up by name later.
        If AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.IR_CP Or (VelmeRel.License.LicenseCheck.VelmeRel_Internal_License And AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.IR_HT) Then

            OptionsToolStripMenuItem = CType(ToolsToolStripMenuItem.DropDownItems.Add("Options..."), ToolStripMenuItem)
            OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"

        End If


        ' Any default pages are cleared, so tabOutputs holds only the pages that the equipment
        ' branch below adds.
        tabOutputs = New TabControl
        tabOutputs.TabPages.Clear()
        tabOutputs.Dock = DockStyle.Fill
        TabContextMenuStrip = New ContextMenuStrip

        Select Case AnalysisEngine.singleton.Equipment

            Case AnalysisEngine.Equipment_t.DIC_RS232_STAGES, AnalysisEngine.Equipment_t.DIC_RS232_NOSTAGES

                ' DIC equipment always has tabs following profile progress, with no menu item to
                ' turn it off. The other branch sets this from tsmiTabsFollowProfileProgress
                ' instead.
                mTabsFollowProfileProgress = True

                ' The dummy viewer is created only for camera groups Zero and One, which are the
                ' only groups whose layout below adds annvwrDummy.
                If DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.Zero Or DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.One Then
                    annvwrDummy = New AnnotateViewer
                    annvwrDummy.Dock = DockStyle.Fill
                End If

                ' Groups Zero and Two use shared viewers 1 and 2 and get Left and Right tabs.
                ' Groups One and Two use viewers 3 and 4 and get Front and Back tabs. Group Two
                ' therefore gets all four tabs.
                If DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.Zero Or DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.Two Then
                    Globals.Singleton().AnnotateViewer1.BackColor = Color.Black
                    Globals.Singleton().AnnotateViewer1.Dock = DockStyle.Fill
                    Globals.Singleton().AnnotateViewer1.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    Globals.Singleton().AnnotateViewer1.Centered = True
                    Globals.Singleton().AnnotateViewer2.BackColor = Color.Black
                    Globals.Singleton().AnnotateViewer2.Dock = DockStyle.Fill
                    Globals.Singleton().AnnotateViewer2.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    Globals.Singleton().AnnotateViewer2.Centered = True

                    tabPageDicLeftImage = New TabPage("Left Image")
                    annvwrDicLeftImage = New AnnotateViewer
                    annvwrDicLeftImage.Centered = True
                    annvwrDicLeftImage.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    annvwrDicLeftImage.Dock = DockStyle.Fill
                    tabPageDicLeftImage.Controls.Add(annvwrDicLeftImage)
                    tabOutputs.TabPages.Add(tabPageDicLeftImage)

                    tabPageDicRightImage = New TabPage("Right Image")
                    annvwrDicRightImage = New AnnotateViewer
                    annvwrDicRightImage.Centered = True
                    annvwrDicRightImage.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    annvwrDicRightImage.Dock = DockStyle.Fill
                    tabPageDicRightImage.Controls.Add(annvwrDicRightImage)
                    tabOutputs.TabPages.Add(tabPageDicRightImage)
                End If

                If DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.One Or DriverMgr.singleton().drv_camera.DICCameraGroup = Drivers.ICameraDriver.DICCameraGroupEnum.Two Then
                    Globals.Singleton().AnnotateViewer3.BackColor = Color.Black
                    Globals.Singleton().AnnotateViewer3.Dock = DockStyle.Fill
                    Globals.Singleton().AnnotateViewer3.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    Globals.Singleton().AnnotateViewer3.Centered = True
                    Globals.Singleton().AnnotateViewer4.BackColor = Color.Black
                    Globals.Singleton().AnnotateViewer4.Dock = DockStyle.Fill
                    Globals.Singleton().AnnotateViewer4.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    Globals.Singleton().AnnotateViewer4.Centered = True

                    tabPageDicFrontImage = New TabPage("Front Image")
                    annvwrDicFrontImage = New AnnotateViewer
                    annvwrDicFrontImage.Centered = True
                    annvwrDicFrontImage.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    annvwrDicFrontImage.Dock = DockStyle.Fill
                    tabPageDicFrontImage.Controls.Add(annvwrDicFrontImage)
                    tabOutputs.TabPages.Add(tabPageDicFrontImage)

                    tabPageDicBackImage = New TabPage("Back Image")
                    annvwrDicBackImage = New AnnotateViewer
                    annvwrDicBackImage.Centered = True
                    annvwrDicBackImage.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                    annvwrDicBackImage.Dock = DockStyle.Fill
                    tabPageDicBackImage.Controls.Add(annvwrDicBackImage)
                    tabOutputs.TabPages.Add(tabPageDicBackImage)
                End If

                tlpDICcameras = New TableLayoutPanel

                Select Case DriverMgr.singleton.drv_camera.DICCameraGroup
                    Case Drivers.ICameraDriver.DICCameraGroupEnum.Zero

                        ' The middle column has an absolute width of zero, so only the two outer
                        ' 50 % columns have visible area in the single row.
                        tlpDICcameras.ColumnCount = 3
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer2, 0, 0)
                        tlpDICcameras.Controls.Add(annvwrDummy, 0, 0)
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer1, 0, 0)
                        tlpDICcameras.RowCount = 1
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

                    Case Drivers.ICameraDriver.DICCameraGroupEnum.One

                        ' This is the vertical form of group Zero: one full-width column and three
                        ' rows, with the middle row at zero height between two 50 % rows.
                        tlpDICcameras.ColumnCount = 1
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                        tlpDICcameras.RowCount = 3
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer3, 0, 0)
                        tlpDICcameras.Controls.Add(annvwrDummy, 0, 0)
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer4, 0, 0)

                    Case Drivers.ICameraDriver.DICCameraGroupEnum.Two

                        ' A 3 x 3 grid places the four viewers in a cross around an empty centre
                        ' cell: viewer 4 at top centre, viewers 1 and 2 on the left and right of
                        ' the middle row, and viewer 3 at bottom centre. The middle row and column
                        ' are given 33.4 % so that the three percentages add up to 100.
                        tlpDICcameras.ColumnCount = 3
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3))
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.4))
                        tlpDICcameras.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3))
                        tlpDICcameras.RowCount = 3
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3))
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 33.4))
                        tlpDICcameras.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3))
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer4, 1, 0)
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer1, 0, 1)
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer2, 2, 1)
                        tlpDICcameras.Controls.Add(Globals.Singleton().AnnotateViewer3, 1, 2)

                End Select

                tlpDICcameras.Dock = DockStyle.Fill
                ' Every DIC group puts its camera layout in cell (1, 1) of TableLayoutPanel1. The
                ' other branch puts tabRecipeCameraView in that same cell.
                TableLayoutPanel1.Controls.Add(tlpDICcameras, 1, 1)

            Case Else

                ' Each new status label is 150 or 160 px wide, and tsslOutputPath shrinks by the
                ' same amount, so the strip's total width is unchanged. Both labels are inserted
                ' at index 1, so the analysis queue label, inserted second, ends up ahead of the
                ' files saved label.
                tsslFilesSaved = New ToolStripStatusLabel

                tsslFilesSaved.BorderSides = ToolStripStatusLabelBorderSides.Right
                tsslFilesSaved.Text = "Files Saved = n/a"
                tsslFilesSaved.Width = 150
                tsslOutputPath.Width = tsslOutputPath.Width - 150
                StatusStrip1.Items.Insert(1, tsslFilesSaved)

                tsslAnalysisQueue = New ToolStripStatusLabel
                tsslAnalysisQueue.BorderSides = ToolStripStatusLabelBorderSides.Right
                tsslAnalysisQueue.Text = "Analysis Queue = 0"
                tsslAnalysisQueue.Width = 160
                tsslOutputPath.Width = tsslOutputPath.Width - tsslAnalysisQueue.Width
                StatusStrip1.Items.Insert(1, tsslAnalysisQueue)

                tabRecipeCameraView = New TabControl
                tabRecipeCameraView.Dock = DockStyle.Fill

                tabRecipeCameraView.TabPages.Add("Live")
                ' The shared ROIViewer is hosted on the Live tab. It is set to fit the image,
                ' centred, without ROI selection. AutoDispose is turned off through its
                ' WorkspaceViewer base type.
                tabRecipeCameraView.TabPages(0).Controls.Add(Globals.Singleton().ROIViewer)
                Globals.Singleton().ROIViewer.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                Globals.Singleton().ROIViewer.CanSelectRoi = False
                Globals.Singleton().ROIViewer.Centered = True
                DirectCast(Globals.Singleton().ROIViewer, Control).Dock = DockStyle.Fill
                DirectCast(Globals.Singleton().ROIViewer, Control).BackColor = Color.Gray
                DirectCast(Globals.Singleton().ROIViewer, Atalasoft.Imaging.WinControls.WorkspaceViewer).AutoDispose = False
                Globals.Singleton().ROIViewer.DataSourceMode = Velmerel.StudioControls.ROIViewer.DataSourceModeValue.All Or (Velmerel.StudioControls.ROIViewer.DataSourceModeValue.Roi_Ratio)
                Globals.Singleton().ROIViewer.ContextMenuFilter = 1

                tsmiTabsFollowProfileProgress = New ToolStripMenuItem("Tabs follow profile progress")
                tsmiTabsFollowProfileProgress.Checked = True
                ' The flag copies the menu item's initial checked state, True, so the two agree at
                ' start-up.
                mTabsFollowProfileProgress = tsmiTabsFollowProfileProgress.Checked

                ' The Historical tab page is built with its own ROIViewer, but it is not added to
                ' tabRecipeCameraView here.
                tabpageHistorical = New TabPage("Historical")
                HistoricalCameraView = New Velmerel.StudioControls.ROIViewer
                HistoricalCameraView.DataSourceMode = Velmerel.StudioControls.ROIViewer.DataSourceModeValue.All Or (Velmerel.StudioControls.ROIViewer.DataSourceModeValue.Roi_Ratio)
                HistoricalCameraView.Dock = DockStyle.Fill
                HistoricalCameraView.BackColor = Color.Gray
                HistoricalCameraView.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                HistoricalCameraView.Centered = True
                tabpageHistorical.Controls.Add(HistoricalCameraView)

                TableLayoutPanel1.Controls.Add(tabRecipeCameraView, 1, 1)
                ' Setting the child index fixes this control's position in TableLayoutPanel1's
                ' control collection, and that position also sets its z-order among siblings.
                TableLayoutPanel1.Controls.SetChildIndex(tabRecipeCameraView, 3)

                ' The Live viewer shows the shared image object held by Globals.Singleton, not a
                ' copy of it.
                DirectCast(Globals.Singleton().ROIViewer, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage1

                ' Part tracking is reported as available only when the global part tracking form
                ' exists.
                Me.PartTrackingAvailable = (Globals.Singleton().PartTrackingForm IsNot Nothing)

                PhaseTabPage = New TabPage("Phase")
                PhaseDisplay = New AnnotateViewer
                PhaseDisplay.Name = "annvwrPhase"
                PhaseDisplay.Centered = True
                PhaseDisplay.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                PhaseDisplay.Dock = DockStyle.Fill
                PhaseDisplay.BackColor = System.Drawing.SystemColors.Control
                ' The phase and displacement viewers share TabContextMenuStrip, which gets its
                ' Save Image item later in this constructor.
                PhaseDisplay.ContextMenuStrip = TabContextMenuStrip
                PhaseTabPage.Controls.Add(PhaseDisplay)

                DisplacementTabPage = New TabPage("Displacement")
                DisplacementDisplay = New AnnotateViewer
                DisplacementDisplay.Name = "annvwrDisplacement"
                DisplacementDisplay.Centered = True
                DisplacementDisplay.AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.FitAlways
                DisplacementDisplay.ContextMenuStrip = TabContextMenuStrip
                DisplacementDisplay.Dock = DockStyle.Fill
                DisplacementDisplay.BackColor = Color.White
                DisplacementTabPage.Controls.Add(DisplacementDisplay)

                ' The label is docked to fill the Displacement tab alongside the displacement
                ' viewer, and it holds the not-available text.
                DisplacementNotAvailable = New Label
                DisplacementNotAvailable.AutoSize = False
                DisplacementNotAvailable.Dock = DockStyle.Fill
                DisplacementNotAvailable.TextAlign = ContentAlignment.MiddleCenter
                DisplacementNotAvailable.Text = "Displacement not available"
                DisplacementTabPage.Controls.Add(DisplacementNotAvailable)

                tabOutputs.TabPages.Add(PhaseTabPage)
                tabOutputs.TabPages.Add(DisplacementTabPage)
                ' The Displacement tab is selected first, even though Phase was added before it.
                tabOutputs.SelectedTab = DisplacementTabPage

        End Select

        'Context menu for analysis file(s) results
        myContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
        AddHandler myContextMenuStrip.Opening, AddressOf myContextMenuStrip_Opening
        ' Add(String) returns a ToolStripItem, so the result is cast to reach it as a
        ' ToolStripMenuItem.
        tsmiOpenFolder = CType(myContextMenuStrip.Items.Add("Open Folder"), ToolStripMenuItem)

        StartStopToolStripMenuItem.Font = New Drawing.Font(StartStopToolStripMenuItem.Font, FontStyle.Bold)
        StartStopToolStripMenuItem.Text = "Start"
        ' Start, Pause and Summary start disabled, along with the error band label.
        StartStopToolStripMenuItem.Enabled = False
        PauseResumeToolStripMenuItem.Text = "Pause"
        PauseResumeToolStripMenuItem.Enabled = False
        SummaryToolStripMenuItem.Enabled = False
        tsslErrorBand.Enabled = False

        'Recent Profiles Menu
        myRecentProfile = New VelmeRel.Utility.RecentItems("Recent Profiles")
        ' Each insert goes to the slot just after LoadToolStripMenuItem and pushes earlier inserts
        ' down. The three calls therefore end up as Load, separator, recent profiles, separator.
        FileToolStripMenuItem.DropDownItems.Insert(FileToolStripMenuItem.DropDownItems.IndexOf(LoadToolStripMenuItem) + 1, New ToolStripSeparator)
        FileToolStripMenuItem.DropDownItems.Insert(FileToolStripMenuItem.DropDownItems.IndexOf(LoadToolStripMenuItem) + 1, myRecentProfile.ContextMenuStripItem)
        FileToolStripMenuItem.DropDownItems.Insert(FileToolStripMenuItem.DropDownItems.IndexOf(LoadToolStripMenuItem) + 1, New ToolStripSeparator)
        ' ApplyGUIdefaults runs after the Recent Profiles entries are in the File menu.
        ApplyGUIdefaults()
        'Tooltip for statusstrip indicators

        myStatusStripTooltip = New ToolTip

        'Thermal Source Indicators
        myRadiantIcon = New Drawing.Bitmap(Me.GetType(), "Radiant.ico")
        ' Both icons are read as manifest resources relative to this form's type. Radiant is the
        ' default, and it is replaced below only when the base platform is IR_HT.
        myConvectiveIcon = New Drawing.Bitmap(Me.GetType(), "Convective.ico")
        tsslThermalSource.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsslThermalSource.Image = myRadiantIcon
        tsslThermalSource.AutoSize = False
        ' AutoSize is off so that the 20 px width holds, which is just room for the left-aligned
        ' icon.
        tsslThermalSource.Width = 20
        tsslThermalSource.ImageAlign = ContentAlignment.MiddleLeft
        tsslThermalSource.ToolTipText = "Thermal Source: Radiant"

        Select Case AnalysisEngine.singleton().BasePlatform
            Case AnalysisEngine.Equipment_t.IR_HT
                tsslThermalSource.Image = myConvectiveIcon
                tsslThermalSource.ToolTipText = "Thermal Source: Convective"
                ' On IR_HT the thermal source label shows Convective and is disabled.
                tsslThermalSource.Enabled = False
        End Select

        'Cooling Devices
        If AnalysisEngine.singleton().BasePlatform = AnalysisEngine.Equipment_t.IR_HT Then
            tsmiBlower = New ToolStripMenuItem("Blower")
            tsmiBlower.CheckOnClick = True
            ' The temperature controller driver may be Nothing here. In that case Blower and
            ' Exhaust are still added to the graph's context menu, but unchecked, instead of being
            ' read from the driver.
            Dim tc_drv As Drivers.ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
            If tc_drv IsNot Nothing Then
                tsmiBlower.Checked = tc_drv.blower
            Else
                tsmiBlower.Checked = False
            End If
            ContextMenuStrip1.Items.Add(tsmiBlower)

            tsmiExhaust = New ToolStripMenuItem("Exhaust")
            tsmiExhaust.CheckOnClick = True
            If tc_drv IsNot Nothing Then
                tsmiExhaust.Checked = tc_drv.exhaust
            Else
                tsmiExhaust.Checked = False
            End If

            ContextMenuStrip1.Items.Add(tsmiExhaust)
        End If

        'LED indicators
        myGreenLEDOff = New Drawing.Bitmap(Me.GetType(), "green-off.gif")
        ' The LED images are loaded as resources relative to this form's type, the same way as the
        ' thermal source icons.
        myGreenLEDOn = New Drawing.Bitmap(Me.GetType(), "green-on.gif")
        myFlashingGreenLED = New System.Drawing.Bitmap(Me.GetType(), "green-blink-0.gif")
        myYellowLEDOff = New Drawing.Bitmap(Me.GetType(), "yellow-off.gif")
        myFlashingYellowLED = New System.Drawing.Bitmap(Me.GetType(), "yellow-blink-0.gif")

        tsslRecipeInfo = New System.Windows.Forms.ToolStripStatusLabel
        StatusStrip1.Items.Add(tsslRecipeInfo)
        ' The recipe info label is appended to the end of the status strip and starts hidden.
        tsslRecipeInfo.Visible = False

        SupportedImageFileType = New List(Of FileType)
        SupportedImageFileType.Add(New FileType("png", "PNG"))
        SupportedImageFileType.Add(New FileType("jpg", "JPEG"))

        Select Case AnalysisEngine.singleton.BasePlatform

            Case AnalysisEngine.Equipment_t.DIC_320_560, AnalysisEngine.Equipment_t.DIC_520_560

                If DriverMgr.singleton().drv_temperature_controller().ExhaustPowerSupported Then
                    ' When exhaust power is supported, indices 11 and 12 are added to the six used
                    ' otherwise.
                    PowerOutIndicies.AddRange(New List(Of Integer)({0, 1, 2, 9, 11, 12, 13, 14}))
                Else
                    PowerOutIndicies.AddRange(New List(Of Integer)({0, 1, 2, 9, 13, 14}))
                End If

            Case AnalysisEngine.Equipment_t.DIC_MULTI_120

                PowerOutIndicies.AddRange(New List(Of Integer)({0, 1, 2, 9, 12, 13}))

            Case AnalysisEngine.Equipment_t.CLTE_CHA600

                PowerOutIndicies.AddRange(New List(Of Integer)({0, 1, 2, 6}))

            Case Else

                ' On the remaining platforms the thermal source is shut down, set to Radiant and
                ' started again before the driver check. If the drivers are not ready, a message
                ' is shown and Exit Select leaves PowerOutIndicies empty.
                AnalysisEngine.singleton.ShutdownThermalSource()
                Globals.Singleton().ThermalSource = AnalysisEngine.ThermalSource_t.Radiant
                AnalysisEngine.singleton.InitThermalSource(Globals.Singleton().ThermalSource)

                Threading.Thread.Sleep(100)

                If Not DriverMgr.singleton.drivers_ready Then
                    MessageBox.Show("Temperature Controller Driver Failed: " & DriverMgr.singleton.drv_temperature_controller().msg)
                    Exit Select
                End If

                ' One index is added per power output name. For example, four names give indices
                ' 0, 1, 2 and 3.
                For i As Integer = 0 To DriverMgr.singleton.drv_temperature_controller.power_out_names.Count - 1
                    PowerOutIndicies.Add(i)
                Next

        End Select

        lblProfileStatus = New Windows.Forms.Label
        ' The status label accepts dragged items through Profile_DragEnter and Profile_DragDrop.
        ' It fills cell (0, 0) and is moved to child index 0 of TableLayoutPanel1.
        lblProfileStatus.AllowDrop = True
        AddHandler lblProfileStatus.DragEnter, AddressOf Profile_DragEnter
        AddHandler lblProfileStatus.DragDrop, AddressOf Profile_DragDrop
        lblProfileStatus.TextAlign = ContentAlignment.MiddleCenter
        lblProfileStatus.Text = "There is no profile in memory."
        lblProfileStatus.Dock = DockStyle.Fill
        TableLayoutPanel1.Controls.Add(lblProfileStatus, 0, 0)
        TableLayoutPanel1.Controls.SetChildIndex(lblProfileStatus, 0)

        InitializeGraph()

        ZedGraphControl1.ContextMenuStrip = ContextMenuStrip1
        ZedGraphControl1.Dock = DockStyle.Fill
        ' The form is shown from inside its own constructor, after the graph is set up. The steps
        ' that follow run while the form is already visible.
        MyBase.Show()

        'TABS CONTEXT MENU STRIP

        'Save Image...
        TabDisplaySaveImageToolStripMenuItem = New ToolStripMenuItem("Save Image...")
        ' The Save Image item starts hidden in the tab context menu.
        TabDisplaySaveImageToolStripMenuItem.Visible = False
        TabContextMenuStrip.Items.Add(TabDisplaySaveImageToolStripMenuItem)

        WaitingToSaveResults = New Label
        WaitingToSaveResults.AutoSize = True
        WaitingToSaveResults.Text = "Waiting to save results..."
        ' Centring uses TabControl1's size at this point. For example, a 600 px wide control and a
        ' 140 px label give x = (600 - 140) / 2 = 230. Neither this label nor SaveProgressBar is
        ' added to any control collection here.
        WaitingToSaveResults.Location = New Point((TabControl1.Width - WaitingToSaveResults.Width) / 2, (TabControl1.Height - WaitingToSaveResults.Height) / 2)

        SaveProgressBar = New AdvancedProgressBar
        SaveProgressBar.Size = New Size(420, 23)
        SaveProgressBar.Location = New Point((TabControl1.Width - SaveProgressBar.Width) / 2, (TabControl1.Height - SaveProgressBar.Height) / 2)

        ' The last selected tab index starts at -1, below any valid tab index.
        LastSelectedTabIndex = -1

        myBackgroundSaveProgressDialog = New frmBackgroundSaveInProgress
        myBackgroundSaveProgressDialog.StartPosition = FormStartPosition.CenterScreen

        ' DIC platforms always get the Controller Parameters text. Other platforms get the power
        ' output limit text only when the controller supports an output limit. An empty text means
        ' no status label is inserted.
        Dim heater_enable_text As String = ""
        Select Case AnalysisEngine.singleton().BasePlatform
            Case AnalysisEngine.Equipment_t.DIC_320_560, AnalysisEngine.Equipment_t.DIC_520_560, AnalysisEngine.Equipment_t.DIC_MULTI_120
                heater_enable_text = "Controller Parameters..."
            Case Else
                If (DriverMgr.singleton().drv_temperature_controller().OutputLimitSupported) Then
                    heater_enable_text = "Power Output Limit: " & UserConfiguration.Singleton().PowerOutputLimit & "%"
                End If
        End Select
        If Not String.IsNullOrWhiteSpace(heater_enable_text) Then
            tsslPowerOutputLimit = New ToolStripStatusLabel(heater_enable_text)
            tsslPowerOutputLimit.Enabled = False
            tsslPowerOutputLimit.BorderSides = ToolStripStatusLabelBorderSides.Right
            ' The new label is inserted just after the error band label in the status strip.
            Dim toolstrip_index As Integer = StatusStrip1.Items.IndexOf(tsslErrorBand)
            StatusStrip1.Items.Insert(toolstrip_index + 1, tsslPowerOutputLimit)
        End If

        If DriverMgr.singleton().drv_temperature_controller().ExhaustPowerSupported Then
            tsslExhaustPower = New ToolStripStatusLabel("Exhaust Power: " & DriverMgr.singleton().drv_temperature_controller().exhaust_power & "%")
            AddHandler tsslExhaustPower.Click, AddressOf tsslExhaustPower_Click
            tsslExhaustPower.BorderSides = ToolStripStatusLabelBorderSides.Right
            ' The exhaust power label is inserted just after the power output limit label.
            ' Clicking it goes to tsslExhaustPower_Click.
            Dim toolstrip_index As Integer = StatusStrip1.Items.IndexOf(tsslPowerOutputLimit)
            StatusStrip1.Items.Insert(toolstrip_index + 1, tsslExhaustPower)

            mfrmCoolingControl = New frmCoolingControl
            AddHandler mfrmCoolingControl.ExhaustPowerChanged, AddressOf mfrmCoolingControl_ExhaustPowerChanged
            AddHandler mfrmCoolingControl.Moved, AddressOf mfrmCoolingControl_Moved
            mfrmCoolingControl.Visible = False
            mfrmCoolingControl.TopLevel = False 'We want this to be a child of the TP
            Me.Controls.Add(mfrmCoolingControl)

            ' The dialog's exhaust power is taken from the driver's current value, converted with
            ' CInt. It is then centred on the form, raised by half the menu strip height plus 6
            ' px. For example, a 1000 x 700 form, a 300 x 200 dialog and a 24 px menu give (350,
            ' 232).
            mfrmCoolingControl.ExhaustPower = CInt(DriverMgr.singleton().drv_temperature_controller().exhaust_power)
            mfrmCoolingControl.Location = New Point((Me.Width / 2) - (mfrmCoolingControl.Width / 2), (Me.Height / 2) - (mfrmCoolingControl.Height / 2) - (MenuStrip1.Height / 2) - 6)

        End If

        ' Event wiring is done last, after every control it may reference has been created.
        connectEvents()

    End Sub

End Class
