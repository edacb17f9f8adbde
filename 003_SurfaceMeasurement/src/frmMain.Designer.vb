Imports VelmeRel.Algorithms
Imports VelmeRel.Utility.VB
Imports System.ComponentModel
Imports VelmeRel.Controls
Imports VelmeRel.DFP
Imports VelmeRel.Processing
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.ThermalProfile.VB
Imports VelmeRel.Recipe
Imports MouseKeyboardActivityMonitor

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.SaveAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ManageGratingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddGratingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveGratingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssAccuracyCheck = New System.Windows.Forms.ToolStripSeparator()
        Me.AccuracyCheckToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseAllWindowsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mdiToolWindowListSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.CameraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HeightToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CameraControlToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserManualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsmiEULA = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.WindowToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1272, 24)
        Me.MenuStrip1.TabIndex = 96
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator2, Me.SaveAllToolStripMenuItem, Me.ToolStripSeparator4, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(132, 6)
        '
        'SaveAllToolStripMenuItem
        '
        Me.SaveAllToolStripMenuItem.Name = "SaveAllToolStripMenuItem"
        Me.SaveAllToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.SaveAllToolStripMenuItem.Text = "Save All..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(132, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ManageGratingsToolStripMenuItem, Me.tssAccuracyCheck, Me.AccuracyCheckToolStripMenuItem, Me.ToolStripSeparator3, Me.OptionsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        '
        'ManageGratingsToolStripMenuItem
        '
        Me.ManageGratingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddGratingToolStripMenuItem, Me.RemoveGratingToolStripMenuItem})
        Me.ManageGratingsToolStripMenuItem.Name = "ManageGratingsToolStripMenuItem"
        Me.ManageGratingsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ManageGratingsToolStripMenuItem.Text = "Manage Gratings"
        '
        'AddGratingToolStripMenuItem
        '
        Me.AddGratingToolStripMenuItem.Name = "AddGratingToolStripMenuItem"
        Me.AddGratingToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.AddGratingToolStripMenuItem.Text = "Add..."
        '
        'RemoveGratingToolStripMenuItem
        '
        Me.RemoveGratingToolStripMenuItem.Name = "RemoveGratingToolStripMenuItem"
        Me.RemoveGratingToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.RemoveGratingToolStripMenuItem.Text = "Remove..."
        '
        'tssAccuracyCheck
        '
        Me.tssAccuracyCheck.Name = "tssAccuracyCheck"
        Me.tssAccuracyCheck.Size = New System.Drawing.Size(207, 6)
        '
        'AccuracyCheckToolStripMenuItem
        '
        Me.AccuracyCheckToolStripMenuItem.CheckOnClick = True
        Me.AccuracyCheckToolStripMenuItem.Name = "AccuracyCheckToolStripMenuItem"
        Me.AccuracyCheckToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AccuracyCheckToolStripMenuItem.Text = "Accuracy Check"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(207, 6)
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.OptionsToolStripMenuItem.Text = "Options..."
        '
        'WindowToolStripMenuItem
        '
        Me.WindowToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloseAllWindowsToolStripMenuItem, Me.mdiToolWindowListSeparator, Me.CameraToolStripMenuItem, Me.HeightToolStripMenuItem, Me.CameraControlToolStripMenuItem})
        Me.WindowToolStripMenuItem.Name = "WindowToolStripMenuItem"
        Me.WindowToolStripMenuItem.Size = New System.Drawing.Size(57, 20)
        Me.WindowToolStripMenuItem.Text = "&Window"
        '
        'CloseAllWindowsToolStripMenuItem
        '
        Me.CloseAllWindowsToolStripMenuItem.Image = CType(resources.GetObject("CloseAllWindowsToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CloseAllWindowsToolStripMenuItem.Name = "CloseAllWindowsToolStripMenuItem"
        Me.CloseAllWindowsToolStripMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.CloseAllWindowsToolStripMenuItem.Size = New System.Drawing.Size(243, 22)
        Me.CloseAllWindowsToolStripMenuItem.Text = "&Close All Windows"
        '
        'mdiToolWindowListSeparator
        '
        Me.mdiToolWindowListSeparator.Name = "mdiToolWindowListSeparator"
        Me.mdiToolWindowListSeparator.Size = New System.Drawing.Size(240, 6)
        '
        'CameraToolStripMenuItem
        '
        Me.CameraToolStripMenuItem.Name = "CameraToolStripMenuItem"
        Me.CameraToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.CameraToolStripMenuItem.Size = New System.Drawing.Size(243, 22)
        Me.CameraToolStripMenuItem.Text = "C&amera"
        '
        'HeightToolStripMenuItem
        '
        Me.HeightToolStripMenuItem.Image = CType(resources.GetObject("HeightToolStripMenuItem.Image"), System.Drawing.Image)
        Me.HeightToolStripMenuItem.Name = "HeightToolStripMenuItem"
        Me.HeightToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F6
        Me.HeightToolStripMenuItem.Size = New System.Drawing.Size(243, 22)
        Me.HeightToolStripMenuItem.Text = "Height"
        '
        'CameraControlToolStripMenuItem
        '
        Me.CameraControlToolStripMenuItem.Image = CType(resources.GetObject("CameraControlToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CameraControlToolStripMenuItem.Name = "CameraControlToolStripMenuItem"
        Me.CameraControlToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F7
        Me.CameraControlToolStripMenuItem.Size = New System.Drawing.Size(243, 22)
        Me.CameraControlToolStripMenuItem.Text = "Ca&mera Control"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UserManualToolStripMenuItem, Me.ToolStripSeparator1, Me.tsmiEULA, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'UserManualToolStripMenuItem
        '
        Me.UserManualToolStripMenuItem.Name = "UserManualToolStripMenuItem"
        Me.UserManualToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me.UserManualToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.UserManualToolStripMenuItem.Text = "User Manual"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(160, 6)
        '
        'tsmiEULA
        '
        Me.tsmiEULA.Name = "tsmiEULA"
        Me.tsmiEULA.Size = New System.Drawing.Size(159, 22)
        Me.tsmiEULA.Text = "EULA"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.AboutToolStripMenuItem.Text = "&About..."
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 809)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1272, 22)
        Me.StatusStrip1.TabIndex = 97
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslStatus
        '
        Me.tsslStatus.Name = "tsslStatus"
        Me.tsslStatus.Size = New System.Drawing.Size(25, 17)
        Me.tsslStatus.Text = "Idle"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1272, 831)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Surface Measurement"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

	End Sub
	Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
	Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents WindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseAllWindowsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mdiToolWindowListSeparator As System.Windows.Forms.ToolStripSeparator

	Private tsmiUtilizeGPUcores As ToolStripMenuItem
	Private tsmiAOTA101Reference As ToolStripMenuItem
	Private tsmiScanningCamera As ToolStripMenuItem
	Private tsmiMeasurementSettings As ToolStripMenuItem

	'Random number generator for Simulation mode
	Private myRandom As Random

	Private ExternalInspectionFails As Boolean 								' Control flag in Simulation mode for triggering simulated External Inspection Failures
	Private InternalInspectionFails As Boolean								' Control flag in Simulation mode for triggering simulated Internal Inspection Failures

	Private tsmiIsmSettings As ToolStripMenuItem

	Private tsmiExternalInspectionCamera As ToolStripMenuItem
	Private mExternalInspectionWindow As frmIsmExternalCamera				' Window Displaying status of External Inspection Camera and option to open full camera view in acquire()
	Private SimulatedIsmExternalCameraFrames As List(Of Intensity16)		' List of simulated Intensities used in place of the live Camera frames in simulation mode
	Private IsmExternalInspectionIntensities As List(Of Intensity16)		' List of Intensities used in processing the optical inspection results

	Private tsmiRemoteNetworkConnection As ToolStripMenuItem
	Private mNetworkTerminal As frmRemoteNetworkConnection					' Provides the Host program the capability to remotely connect to and control SM

	Private ClientAuthenticated As Boolean									' Remote network client (ISM) authentication complete
	Private mIsmPlc As IsmPlc												' Object that mimics Controller I/O ISM is expecting.

	Private PreviousCloseAllWindowsOnAcquire As Boolean						' Boolean used to track if the window state before an acquisition is open or closed

	Private mIsmInspectionImages As frmIsmInspectionImages					' Window Displaying status of External / Internal Inspection camera results
	Private mfrmWaferIndicator As frmWaferIndicator							' Window indicating if a full height wafer is calibrated and in the Thickness images position
	Private mIsmMachineControls As IsmMachineControls						' Window with Buttons to toggle machine control points (temp regulation, grip, laser, home, etc)

	Private tsmiIsmMachineStatus As ToolStripMenuItem
	Private mfrmIsmMachineStatus As frmIsmMachineStatus						' Window showing machine states (status, grip state, laser state, etc.)

	Private ExternalInspectionFailed As Boolean								' Boolean to indicate to the controller that the external inspection failed
	Private InternalInspectionFailed As Boolean								' Boolean to indicate to the controller that the internal inspection failed
	Private lblInspectionStatus As Label									' Lable to indicate INSPECTING when camera inspections are underway.

	Private btnContinue As GlowingButton						' Top level display button for Inspection images to report 'Continue' accept command

	Private tsmiHome As ToolStripMenuItem
	Private HomeDialog As frmHomeDialog										' ISM Home dialog. Dismissed when Homing has completed.

	Private myFringeMotionSystem As VelmeRel.Engine.Drivers.IMotionDriver	' Motion System for Fringe Projector [FringeMotionSystem]
	Private myPartMotionSystem As VelmeRel.Engine.Drivers.IMotionDriver	' Motion System for Part Stage [PartMotionSystem]

	Private tsmiPartTracking As ToolStripMenuItem			  ' Enable / Disable top level part tracking access

	Private InitialFocus As Boolean

	Private mdiChildWindowListSeparator As ToolStripSeparator				' Separator for child window menu

	Private myUserConfigFile As String

	Private ShownOnce As Boolean

	Private myCameraForm As frmCamera

	Private myDICCameraForm As frmDICcameras
	Private myDIC2CameraForm As frmDICcameras

	Private myDFPCameraForm As frmDFPCamera

	Private LimitTripped As Boolean

	Private MotionSystemStatusInfo As String

	Private myThermalProfiler As frmThermalProfiler

	Private TempPhaseName As String

	Private myFramerate As Integer
	Private myCameraResolution As System.Drawing.Size

	Private myCoreDLLversion As String

	Private mSaveImagePath As String

	Private SavePhaseImageContextMenuItem As ToolStripItem
	Private SaveFullFieldImageContextMenuItem As ToolStripItem
	Private SquareROIBoundsContextMenuItem As ToolStripItem

	Private myHeightControl As frmFixedToolWindow
	Private myCameraControl As frmCameraControl

	Private tsmiSimulatedCameraSettings As ToolStripMenuItem 	' Top level Menu item for the dialog allowing manipulation of the Simulation Camera mode settings.
	Public mySimulationSettings As frmSimulationSettings					' Simulation Camera dialog object.

	Private EStopTripped As Boolean

	Private mfrmMetadata As frmMetadata

	Private tsmiProjectorPositionControl As ToolStripMenuItem
	Private myTimer As VelmeRel.Timing.StopwatchTimer

	Private myGlobalKeyboardHook As KeyboardHookListener

	Private tsmiThermalProfiler As ToolStripMenuItem
	Private tsmiThermalProfilerOpen As ToolStripMenuItem

	Private mRecipeTool As VelmeRel.AtalasoftSupport.RecipeTool
	Private tsmiRecipe As ToolStripMenuItem
	Private tsmiNewRecipe As ToolStripMenuItem
	Private tsmiLoadRecipe As ToolStripMenuItem
	Private tsmiSaveRecipe As ToolStripMenuItem

	Private tsmiMetadata As ToolStripMenuItem
	Private tsmiAutosaveSettings As ToolStripMenuItem
	Private tsmiRTAmode As ToolStripMenuItem

	Private tsmiGaugeResultSummary As ToolStripMenuItem
	Private myGaugeResultSummaryWindow As VelmeRel.AtalasoftSupport.RecipeTool.GaugeResultTable

	Private mMdiClient As MdiClient
	Private mySplash As VelmeRel.Utility.IfrmSplash

	Private frmLensControlWindow As frmLensControl
	Private tsmiLensControl As ToolStripMenuItem

	Private mDicFocusIndicator As VelmeRel.PartTracking.FocusIndicator

	Private lblDfpDualPhaseAveragingActive As Label

#Region "Designer"

	Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents tssAccuracyCheck As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents OptionsToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents ManageGratingsToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents AddGratingToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents RemoveGratingToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
	Friend WithEvents AccuracyCheckToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
	Friend WithEvents CameraToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents CameraControlToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents HeightToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents UserManualToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
	Friend WithEvents SaveAllToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
	Friend WithEvents tsmiEULA As ToolStripMenuItem

#End Region

End Class
