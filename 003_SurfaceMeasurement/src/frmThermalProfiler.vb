#Region " Imported Namespaces "
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Threading
Imports ZedGraph
Imports Label = System.Windows.Forms.Label
Imports Atalasoft.Annotate
Imports VelmeRel.Controls
Imports VelmeRel.ThermalProfile
Imports VelmeRel.ThermalProfile.Utility

#End Region 'Imported Namespaces

Partial Public Class frmThermalProfiler

#Region " Thermocouple Context Menu Fields "

    ''' <summary>
    ''' Declared here rather than in the designer part, yet InitializeComponent creates it and puts
    ''' it second in StatusStrip1, between tsslOutputPath and tsslThermalSource. Removing or
    ''' renaming this field breaks the designer code.
    ''' </summary>
    Friend WithEvents tsslStatus As System.Windows.Forms.ToolStripStatusLabel
    Private mUnresponsiveThermocoupleDialog As frmUnresponsiveThermocoupleWarningDialog
    Private mfrmCoolingControl As frmCoolingControl

    Private PowerOutIndicies As List(Of Integer)


    ''' <summary>
    ''' InitializeComponent does not create this menu or the items below it. They stay Nothing until
    ''' code assigns them. Without WithEvents, their handlers can only be attached with AddHandler,
    ''' not a Handles clause.
    ''' </summary>
    Private ctxmnuColumnHeader As ContextMenuStrip
    Private tsmiRenameThermocouple As ToolStripMenuItem
    ''' <summary>  Separator between "rename" and "show 'x', hide 'x', show all"   </summary>
    Private tsmiRenameThermocoupleSeparator As ToolStripSeparator
    Private tsmiShowAllInfoColumns As ToolStripMenuItem
    Private tsmiHideAllInfoColumns As ToolStripMenuItem
    Private tsmiInfoColumnVisibilitySeparator As ToolStripSeparator

#End Region 'Thermocouple Context Menu Fields

#Region " Thermocouple Status Icon Fields "

    ''' <summary>     Tooltip to display on mouse-over of thermocouple icons  </summary>
    Private mActionTooltip As ToolTip
    Private LastMouseLocation As Point

#End Region 'Thermocouple Status Icon Fields

#Region " Camera Control Fields "

    Private myManualProfileControls As ManualProfileControls

    ''' <summary>  Enables/disables manual mode controls when toggled  </summary>
    Private tsmiManualMode As ToolStripMenuItem

#End Region 'Camera Control Fields

#Region " Analysis Progress Fields "

    ''' <summary>
    ''' Both start at 0. Any ratio of the two needs RoiTotal checked for zero first.
    ''' </summary>
    Private RoiCompleted As Integer
    Private RoiTotal As Integer
    Private tsslAnalysisQueue As ToolStripStatusLabel
    Private tsslFilesSaved As ToolStripStatusLabel
    ''' <summary>
    ''' Nothing until assigned. Iterating it before then throws.
    ''' </summary>
    Private OutputWriters As List(Of VelmeRel.Recipe.OutputWriter)

    Private pbarAnalysisProgress As VelmeRel.Controls.AdvancedProgressBar

    ''' <summary>  Displayed while profile is downloading to profiler board  </summary>
    Private lblProfileLoading As Label

    ''' <summary>  To communicate with user during profile steps </summary>
    Private lblProfileStatus As Label

#End Region 'Analysis Progress Fields

#Region " Thermocouple Plot Fields "

    ''' <summary>
    ''' InitializeComponent does not create this control or add it to TableLayoutPanel1. It is
    ''' Nothing until assigned in code, and its events need AddHandler.
    ''' </summary>
    Private ZedGraphControl1 As ZedGraph.ZedGraphControl

#End Region 'Thermocouple Plot Fields

#Region " Other Fields "

    ''' <summary>
    ''' False until first set, so before the form has been activated once this reads as part
    ''' tracking disabled.
    ''' </summary>
    Private PartTrackingEnabledAtLastFormActivation As Boolean

    ''' <summary>  Shows memory usage, etc. for queued image saves </summary>
    Private myBackgroundSaveProgressDialog As frmBackgroundSaveInProgress

    ''' <summary>
    ''' Starts at 0, which is also the first tab's index. A zero here cannot tell "no tab recorded
    ''' yet" apart from "first tab selected".
    ''' </summary>
    Private LastSelectedTabIndex As Integer
    ''' <summary>
    ''' A Mutex must be released by the thread that acquired it. Releasing it from any other thread
    ''' throws.
    ''' </summary>
    Private AnalysisEndMutex As Mutex
    ''' <summary>
    ''' <para>Holds the temporary .akr version of the current result achine file</para>
    ''' <remarks>Used to write the temp .akr</remarks>
    ''' </summary>
    Private TemporaryResultFolder As String

#End Region 'Other Fields

#Region " Automated Action Fields "

    Private AcquisitionCounter As Integer

    ''' <summary>  Displayed when ambient image acquisition is in progress  </summary>
    Private DisplacementNotAvailable As Label

    ''' <summary>  Displayed when waiting for analysis to finish/saving to complete </summary>
    Private WaitingToSaveResults As Label

    Private mSelectedROI As String

    ''' <summary>  Control containing different tabs to display different outputs  </summary>
    Private tabOutputs As TabControl

    'these controls are in the tab control (tabOutputs) above:
    Private PhaseTabPage As TabPage
    Private PhaseDisplay As Atalasoft.Annotate.UI.AnnotateViewer
    Private DisplacementTabPage As TabPage
    Private DisplacementDisplay As Atalasoft.Annotate.UI.AnnotateViewer
    Private SaveProgressBar As VelmeRel.Controls.AdvancedProgressBar

    Private TabContextMenuStrip As ContextMenuStrip
    Private TabDisplayAutoUpdateToolStripMenuItem As ToolStripMenuItem
    Private TabDisplayGotoMostRecentToolStripMenuItem As ToolStripMenuItem
    Private TabDisplaySaveImageToolStripMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' Both fields are declared as ToolStripMenuItem by this one line.
    ''' </summary>
    Private tsmiBlower, tsmiExhaust As ToolStripMenuItem

    Private tsmiOpenFolder As ToolStripMenuItem

    Private tabPageDicLeftImage As TabPage
    Private annvwrDicLeftImage As Atalasoft.Annotate.UI.AnnotateViewer
    Private tabPageDicRightImage As TabPage
    Private annvwrDicRightImage As Atalasoft.Annotate.UI.AnnotateViewer
    Private tabPageDicFrontImage As TabPage
    Private annvwrDicFrontImage As Atalasoft.Annotate.UI.AnnotateViewer
    Private tabPageDicBackImage As TabPage
    Private annvwrDicBackImage As Atalasoft.Annotate.UI.AnnotateViewer

#End Region 'Automated Action Fields

#Region " Part Tracking Fields "
    ''' <summary>
    ''' False until set, so part tracking counts as unavailable until code says otherwise.
    ''' </summary>
    Private PartTrackingAvailable As Boolean
#End Region 'Part Tracking Fields


#Region " OpenGL fields "
    Private theMainForm As frmMain
    Private myOpenGL_SceneSettings As VelmeRel.Graphing.OpenGL.SceneSettings
    Private myOpenGL_Scene As VelmeRel.Graphing.OpenGL.OffscreenControl
    Private mySingleDisplacementRenderer As VelmeRel.Graphing.OpenGL.SingleDisplacementRenderer
#End Region 'OpenGL Fields

    ''' <summary>
    ''' Not one of the File, Tools and Help menus that InitializeComponent adds to MenuStrip1.
    ''' </summary>
    Private OptionsToolStripMenuItem As ToolStripMenuItem

    ''' <summary>  Used to simulate Acquisitions when no camera is present  </summary>
    Private SimulatedAcquisitionCount As Integer

    ''' <summary>
    ''' Nothing until assigned, so reading its length before then throws.
    ''' </summary>
    Private SimulatedCameraImage() As String
    Private Lastpage As Boolean

    Private CantCloseDialog As Form

    Private myTemperatureIcon As Bitmap
    Private myTimeIcon As Bitmap
    Private myRadiantIcon As Bitmap
    Private myConvectiveIcon As Bitmap


    'Cooling Control LEDs
    Private myGreenLEDOff As Image

    Private myGreenLEDOn As Image

    Private myFlashingGreenLED As Image
    Private myYellowLEDOff As Image
    Private myFlashingYellowLED As Image

    ''' <summary>
    ''' Holds the index of the last Pagedown pressed
    ''' </summary>
    ''' <remarks></remarks>
    Private PreviousPageDownIndex As Integer

    Private SupportedImageFileType As List(Of VelmeRel.Utility.FileType)

    ''' <summary>  Contains a list of all the annotate viewers in DIC tabs  </summary>
    Private annvwrDisplacement As List(Of Atalasoft.Annotate.UI.AnnotateViewer)
    Private annvwrDummy As Atalasoft.Annotate.UI.AnnotateViewer

    ''' <summary>  Contains all the tables used to display DIC tabs  </summary>
    Private tlpDICcameras As TableLayoutPanel

    ''' <summary>
    ''' A separate field from the designer's ContextMenuStrip1. InitializeComponent never assigns
    ''' this one.
    ''' </summary>
    Private myContextMenuStrip As ContextMenuStrip

    ''' <summary>  Time per thermal profile step  </summary>
    Private WorkingTimePerStep As Single

    ''' <summary>  The error band </summary>
    Private WorkingErrorBand As Integer

    Private myLoadedInputProfile As InputProfile

    Private mAutomatedProfileActions As List(Of AutomatedActionValue)

    Private myInputProfileSteps As List(Of InputProfileStep)

    Private myOutputProfile As OutputProfile

    ''' <summary>  Holds the checkboxes for the thermocouple information  </summary>
    Private chkThermocoupleActive() As CheckBox

    ''' <summary>  Holds the labels for the thermocouple information  </summary>
    Private lblThermocoupleValue() As Label

    ''' <summary>  Forces a revert to manual when image save finishes  </summary>
    Private BothModesSupported As Boolean

    Private mShowModeChangeNotification As Boolean

    ''' <summary>
    ''' <para>Holds the selected row in the output grid</para>
    ''' <remarks>Used to manipulate selected action, e.g. delete, edit</remarks>
    ''' </summary>
    Private currentlySelectedGridIndex As Integer


#Region " Load fields "

#End Region

    ''' <summary>
    ''' <para>Indicates that the user has executed a profile once before to 
    ''' set an initial temperature</para>
    ''' <remarks>This removes all events from the grid without changing the 
    ''' input grid.</remarks>
    ''' </summary>
    Private FirstTimeProfileExecuted As Boolean

    ''' <summary>
    ''' An Integer, so any time stored here loses its fractional part.
    ''' </summary>
    Private StartPauseTime As Integer
    ''' <summary>
    ''' Starts at 0, which is also a valid grid row. A zero cannot mean "no pause row" on its own.
    ''' </summary>
    Private PauseGridRow As Integer

    ''' <summary>  Flag to note Scrollbar changed internally </summary>
    Private ProgrammaticalySetScrollPosition As Boolean
    Private VerticalScrollFired As Boolean
    Private myMessageBoxMessage As String
    Private myMessageBoxTitle As String
    Private myMessageBoxButtons As MessageBoxButtons
    Private myMessageBoxIcon As MessageBoxIcon

    Private myUserConfiguration As UserConfiguration
    Private PageDown As Boolean
    Private myPane As GraphPane

    Private mProcessName As List(Of String)

    ''' <summary>
    ''' <para>Keeps track of the value context menu</para>
    ''' <remarks>Used to help determine if necessary to refresh the profile 
    ''' graph.</remarks>
    ''' </summary>
    Private ContextMenuVisible As Boolean
    ''' <summary>
    ''' Holds a full PointF, so the X coordinate is stored along with the Y value.
    ''' </summary>
    Private InputProfileMaxY As PointF
    Private InputProfileMinY As PointF
    Private myActions As List(Of ProfileActionValue)
    Private mySplash As VelmeRel.Utility.IfrmSplash
    Private DFP2_RestoreAlignmentGrid As Boolean
    Private mRecipeTool As VelmeRel.AtalasoftSupport.RecipeTool
    Private mRecipe As VelmeRel.Recipe.akx_recipe
    Private WorkingresultRecipe As VelmeRel.Recipe.akx_recipe
    Private tabRecipeCameraView As TabControl
    Private HistoricalCameraView As Velmerel.StudioControls.ROIViewer
    Private tabpageHistorical As TabPage

    ''' <summary>  Determine if tabs follow profile step progression </summary>
    Private tsmiTabsFollowProfileProgress As ToolStripMenuItem
    Private mTabsFollowProfileProgress As Boolean

    ''' <summary>   True if tabs are being cleared  </summary>
    Private ClearingTabs As Boolean

    ''' <summary>   Current display camera  </summary>
    Private RecipeSettings As VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings

    ''' <summary>  Camera Control LogicalName  </summary>
    Private CameraControl As Control

    Private tsslRecipeInfo As ToolStripStatusLabel
    Private tsslPowerOutputLimit As ToolStripStatusLabel
    Private tsslExhaustPower As ToolStripStatusLabel
    Private PositionAvailable As Boolean
    Private ShowUnresponsiveThermocoupleWarningDialogs As Boolean
    Private mProfileGaugesCalculationFrequency As Integer

#Region " DFP2  - Profile Results Table "
    Private mDataGridView As VelmeRel.Controls.AdvancedDataGridView

    ''' <summary>
    ''' The table of statistics on the profile, including closed loop errors, power percentages, and setpoint and actual temperatures
    ''' </summary>
    Private dgvProfileGauges As AdvancedDataGridView

    ''' <summary>
    ''' Context menu / popup menu for getting data gridview menu items
    ''' </summary>
    Private ctxmnuProfileGauges As ContextMenuStrip
    Private tsmiHideProfileGaugesTable As ToolStripMenuItem
    Private tsmiSaveProfileGaugesTable As ToolStripMenuItem
    Private mSplcDataGridViews As SplitContainer

#End Region 'DFP2  - Profile Results Table

    Private tssShowProfileGaugesTableSeparator As ToolStripSeparator
    Private tsmiShowProfileGaugesTable As ToolStripMenuItem

End Class
