' Declares the designer half of a camera window: its public events, the private fields that hold
' its viewer, menu, calibration, zoom, recipe and part-tracking state, its disposal, and its
' initial layout. InitializeComponent docks an annotation image viewer to fill the client area
' above a status strip with three bordered panes. It also adds a hidden menu strip whose File item
' only matches by name when merged, so its single Save Full Field Image entry is inserted at index
' 1 of a matching parent File menu. The form has no control box and uses a sizable tool-window
' border with manual start position.
#Region " Imports "

Imports VelmeRel.Utility
Imports VelmeRel.PartTracking
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports VelmeRel.DFP
Imports Velmerel.StudioControls
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.AtalasoftSupport
Imports Atalasoft.Annotate
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.DrawingTools
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging.ColorManagement
Imports System.Threading
Imports Velmerel.StudioControls.DialogWindows
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.Timing
Imports SurfaceMeasurement.frmCamera

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

#Region " Events "

    ''' <summary>
    ''' Each event's delegate type fixes the handler signature that subscribers must match, whether
    ''' they attach with AddHandler or WithEvents.
    ''' </summary>
    Public Event BeginAcquisition As BeginAcquisitionEventHandler
    Public Event MeasurementCompleted As MeasurementCompletedEventHandler
    Public Event UpdateMetadataSettingsWindow As UpdateMetadataSettingsWindowEventHandler
    Public Event ShowMetadataSettingsWindow As ShowMetadataSettingsWindowEventHandler

#End Region

#Region " Global Members "
    ''' <summary>
    ''' Holds one part-tracker form instance; it stays Nothing until assigned.
    ''' </summary>
    Private myPartTrackingForm As VelmeRel.PartTracking.frmPartTracker

    'Adds tooltip support to the status strip for the tsslPartTracking control TRUE/False state should change automatically with PartTrckerIsEnabled
    Private tsslPartTracking As ToolStripStatusLabel

    Private tsmiAssignModel As ToolStripMenuItem
    Private tsmiTrackParts As ToolStripMenuItem

    '4-element ROI(x,y,width,height) is drawn by acquisition engine when PartTrackerIsEnabled is True
    Private TrackedPartsLayer As LayerAnnotation

    Private mSpecializedPartTrackingFunction As SpecializedPartTrackingFunctionValue ' Used to track mouse mode when group or in new partt sdetup mode

    Private tsmiPartTracking As ToolStripMenuItem 'If the PartTrackerIsEnabled menu item is checked then the tsmiAddLocation menu item will be enabled
    Private PartTrackingSearchAreaPen As Atalasoft.Annotate.AnnotationPen 'Colors search area in each ROIs blue
    Private mTrackedPartsGroup As VelmeRel.Recipe.Group

    'Model Setup
    Private annModelOutline As AnnotationUI 'The AkroRectangle annotation used to draw custom model outline for part tracking
    Private ctxmnuModelOutline As ContextMenuStrip 'Variables below are the custom pop up menu shown on annViewer mouse click when bottom layer is active
    Private tsmiSetModel As ToolStripMenuItem 'Pops form to set mm per pixel and create model outline
    Private tsslOrientation As ToolStripStatusLabel 'Alerts user which coordinate system will be reported. Must Setup Model to change orientation

    ''' <summary>
    ''' Keyed by Guid, so each result display form has one entry per id, and Dictionary.Add throws
    ''' on a repeated key.
    ''' </summary>
    Private ResultWindow As Dictionary(Of System.Guid, Velmerel.StudioControls.frmMultiROIDIsplay)
    ''' <summary>
    ''' Keyed by writer object, pairing each output writer with the display form it belongs to.
    ''' </summary>
    Private OutputWriters As Dictionary(Of OutputWriter, Velmerel.StudioControls.frmMultiROIDIsplay)

    Private AdministratorUser As Boolean
    ''' <summary>
    ''' The calibration date is kept as text, not a Date, so no date arithmetic or comparison
    ''' applies to it as stored.
    ''' </summary>
    Private LastCalibrationDate As String


    Private StandardPen As Atalasoft.Annotate.AnnotationPen
    Private CalibrationPen As Atalasoft.Annotate.AnnotationPen

    Private ROIcolor As Color

    ''' <summary>
    ''' Name is used as spelled; it starts False like every Boolean field here.
    ''' </summary>
    Private AcquisitonStarted As Boolean

    'Annotation controller to handle mode swtiching and annotation deletion
    Private mAnnotationController As AnnotationController

    Private ROISelected As Boolean

    Private AcquisitionTitle As String

    Private AlignmentLayer As LayerAnnotation
    Private mAlignmentLineColor As Color

    Private AccuracyCheckRoiPAT As Single 'The acccuracy check this is reported so the threshold may be set appropriately.
    ''' <summary>
    ''' Declares two rectangle annotations in one statement, both typed as AkroRectangleAnnotation.
    ''' </summary>
    Private calUpperPlane, calLowerPlane As AkroRectangleAnnotation
    Private AccuracyPen As AnnotationPen

    Private mCalibrationSmoothIterations, mCalibrationSmoothingKernelSize As Integer 'The initial acutal calibration smoothing parameters
    Private tssbCalibrateDFP As ToolStripMenuItem
    Private myBlockStepHeight As VelmeRel.Utility.Single_w_length
    Private myLabel As VelmeRel.dotAnnotateExtensions.AnnotationLabel
    Private myCameraResolution As Size

    Private tsmiAcquire As ToolStripMenuItem
    Private tsmiSquareROIBounds As ToolStripMenuItem
    Private AcquireContextMenuItem As ToolStripMenuItem
    Private tsmiAlignmentGrid As ToolStripMenuItem


    Private tsmiStandby As ToolStripMenuItem

    Private FillROIContextMenuItem As ToolStripMenuItem
    Private OpenThermalProfilerContextMenuItem As ToolStripMenuItem
    Private SaveFullFieldImageContextMenuItem As ToolStripMenuItem


    Private CrossHairsContextMenuItem As ToolStripMenuItem
    Private mSaveImagePath As String
    ''' <summary>
    ''' Starts False, marking that no subscription has been made yet.
    ''' </summary>
    Private Subscribed As Boolean

    Private mMode As ModeValue

    ''' <summary>
    ''' A keyboard hook listener, so key activity can be observed beyond this form's own focus.
    ''' </summary>
    Private myGlobalKeyboardHook As MouseKeyboardActivityMonitor.KeyboardHookListener

    Private ROISearchAreaLayer As LayerAnnotation

    Private myZoomTool As ZoomTool
    Private tsslZoom As ToolStripStatusLabel
    ''' <summary>
    ''' Zoom targets are stored separately so the search area and the recipe extents can each be
    ''' zoomed to.
    ''' </summary>
    Private mSearchAreaZoomTarget As ZoomTool.ZoomTarget
    Private mRecipeExtentsZoomTarget As ZoomTool.ZoomTarget

    Private mRecipeTool As RecipeTool
    Private OnDemandRecipeResults As AnalysisResultList
    Private mRecipeAcquisitionCounter As Integer
    Private RunRecipeSettings As RecipeTool.RtaSettings

    Private tsslFieldOfView As ToolStripStatusLabel
    Private tsslNoXyCalibration As ToolStripStatusLabel
    Private mMaxAmplitude As Single
    Private mPhaseAmplitudeAdjustmentDialog As IfrmPhaseAmplitude
    Private myOrientationDialog As frmOrientationDialog
    Private mEditROIdialog As IEditROIdialog

    Private mAutoSaveSettings As AutosaveSettings

    Private mDfpCalibration As DfpCalibration


    Private lblLiveViewSuspended As System.Windows.Forms.Label

    ''' <summary>
    ''' Mouse-down point and starting scroll position are paired so a drag can be measured against
    ''' where it began; both default to (0,0).
    ''' </summary>
    Private mMouseDownLocation As Point
    Private mInitialScrollPosition As Point
#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally ensures the base form is disposed even if disposing the component container
        ' throws.
        Try
            ' Managed components are released only on an explicit Dispose call, not from
            ' finalization, and only when the designer created a container.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDFPCamera))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslCameraIris = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslPhaseAmplitudeThreshold = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslROI = New System.Windows.Forms.ToolStripStatusLabel()
        Me.annvwrImageDisplay = New VelmeRel.AtalasoftSupport.AnnotateViewer2()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFullFieldImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslCameraIris, Me.tsslPhaseAmplitudeThreshold, Me.tsslROI})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 478)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.ShowItemToolTips = True
        Me.StatusStrip1.Size = New System.Drawing.Size(643, 24)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslCameraIris
        '
        Me.tsslCameraIris.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslCameraIris.Name = "tsslCameraIris"
        Me.tsslCameraIris.Size = New System.Drawing.Size(174, 19)
        Me.tsslCameraIris.Text = "Camera Expsoure Time: n/a"
        '
        'tsslPhaseAmplitudeThreshold
        '
        Me.tsslPhaseAmplitudeThreshold.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslPhaseAmplitudeThreshold.Name = "tsslPhaseAmplitudeThreshold"
        Me.tsslPhaseAmplitudeThreshold.Size = New System.Drawing.Size(101, 19)
        Me.tsslPhaseAmplitudeThreshold.Text = "Phase Amplitude Threshold"
        '
        'tsslROI
        '
        Me.tsslROI.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslROI.Name = "tsslROI"
        Me.tsslROI.Size = New System.Drawing.Size(30, 19)
        Me.tsslROI.Text = "ROI"
        '
        'annvwrImageDisplay
        '
        Me.annvwrImageDisplay.AntialiasDisplay = Atalasoft.Imaging.WinControls.AntialiasDisplayMode.ScaleToGray
        Me.annvwrImageDisplay.BackColor = System.Drawing.Color.Black
        Me.annvwrImageDisplay.DefaultSecurity = Nothing
        Me.annvwrImageDisplay.DisplayProfile = Nothing
        Me.annvwrImageDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.annvwrImageDisplay.Location = New System.Drawing.Point(0, 0)
        Me.annvwrImageDisplay.Magnifier.BackColor = System.Drawing.Color.White
        Me.annvwrImageDisplay.Magnifier.BorderColor = System.Drawing.Color.Black
        Me.annvwrImageDisplay.Magnifier.Size = New System.Drawing.Size(100, 100)
        Me.annvwrImageDisplay.Name = "annvwrImageDisplay"
        Me.annvwrImageDisplay.OutputProfile = Nothing
        Me.annvwrImageDisplay.RotationSnapInterval = 0.0!
        Me.annvwrImageDisplay.RotationSnapThreshold = 0.0!
        Me.annvwrImageDisplay.Selection = Nothing
        Me.annvwrImageDisplay.Size = New System.Drawing.Size(643, 478)
        Me.annvwrImageDisplay.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default
        Me.annvwrImageDisplay.TabIndex = 94
        Me.annvwrImageDisplay.Text = "AnnotateViewer1"
        Me.annvwrImageDisplay.ToolTip = Nothing
        Me.annvwrImageDisplay.UndoManager.Levels = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(643, 24)
        Me.MenuStrip1.TabIndex = 95
        Me.MenuStrip1.Text = "MenuStrip1"
        Me.MenuStrip1.Visible = False
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveFullFieldImageToolStripMenuItem})
        Me.FileToolStripMenuItem.MergeAction = System.Windows.Forms.MergeAction.MatchOnly
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'SaveFullFieldImageToolStripMenuItem
        '
        Me.SaveFullFieldImageToolStripMenuItem.MergeAction = System.Windows.Forms.MergeAction.Insert
        Me.SaveFullFieldImageToolStripMenuItem.MergeIndex = 1
        Me.SaveFullFieldImageToolStripMenuItem.Name = "SaveFullFieldImageToolStripMenuItem"
        Me.SaveFullFieldImageToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.SaveFullFieldImageToolStripMenuItem.Text = "Sav&e Full Field Image..."
        '
        'frmDFPCamera
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(643, 502)
        Me.ControlBox = False
        Me.Controls.Add(Me.annvwrImageDisplay)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmDFPCamera"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Camera"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' WithEvents fields let Handles clauses bind event handlers, and assigning a new object to a
    ''' field moves those handlers to it.
    ''' </summary>
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents annvwrImageDisplay As VelmeRel.AtalasoftSupport.AnnotateViewer2
    Friend WithEvents tsslPhaseAmplitudeThreshold As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslROI As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslCameraIris As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Kept hidden but set as MainMenuStrip, so it serves to merge its items into another menu
    ''' rather than to show on this form.
    ''' </summary>
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' MergeIndex 1 places this entry second in the target File menu when menus merge.
    ''' </summary>
    Friend WithEvents SaveFullFieldImageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
