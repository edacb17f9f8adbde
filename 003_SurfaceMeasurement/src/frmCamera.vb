Option Explicit On
Option Infer Off

Imports VelmeRel.Utility.VB.clsTypeExtensions
Imports BetterFolderBrowser
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Utility.CPP
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Metadata
Imports Velmerel.StudioControls
Imports VelmeRel.ThermalProfile.VB
Imports ZedGraph
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Utility.VB
Imports Atalasoft.dotImage.WinControls
Imports System.Drawing
Imports Atalasoft.Annotate.Layers
Imports Atalasoft.Imaging.AdvancedImaging
Imports VelmeRel.PartTracking
Imports System.Resources
Imports System.Runtime.InteropServices
Imports VelmeRel.Modbus
Imports MouseKeyboardActivityMonitor
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports VelmeRel.Recipe
Imports VelmeRel.Recipe.RecipeExtensions
Imports VelmeRel.dotAnnotateExtensions.ImmutablePens

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form release its window handle even if disposing the
        ' components throws.
        Try
            ' components stays Nothing when the designer has nothing to track. When disposing is
            ' False the call comes from the finalizer, so managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                ' Container.Dispose disposes every component that was added to the container. The
                ' controls created in InitializeComponent are not added to it, so they are
                ' disposed through the base call instead.
                components.Dispose()
            End If
        Finally
            ' Form.Dispose disposes each child control in Controls. That covers the viewer, the
            ' status strip and the hidden menu strip, which in turn dispose the items they hold.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCamera))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tssbGrating = New System.Windows.Forms.ToolStripSplitButton()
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
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tssbGrating, Me.tsslCameraIris, Me.tsslPhaseAmplitudeThreshold, Me.tsslROI})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 478)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.ShowItemToolTips = True
        Me.StatusStrip1.Size = New System.Drawing.Size(643, 24)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tssbGrating
        '
        Me.tssbGrating.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tssbGrating.Image = CType(resources.GetObject("tssbGrating.Image"), System.Drawing.Image)
        Me.tssbGrating.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tssbGrating.Name = "tssbGrating"
        Me.tssbGrating.Size = New System.Drawing.Size(62, 22)
        Me.tssbGrating.Text = "Grating"
        '
        'tsslCameraIris
        '
        Me.tsslCameraIris.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslCameraIris.Name = "tsslCameraIris"
        Me.tsslCameraIris.Size = New System.Drawing.Size(174, 19)
        Me.tsslCameraIris.Text = "Camera Exposure Time: n/a"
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
        Me.annvwrImageDisplay.RotationSnapInterval = 0!
        Me.annvwrImageDisplay.RotationSnapThreshold = 0!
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
        'frmCamera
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
        Me.Name = "frmCamera"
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
    ''' Its four items appear left to right in AddRange order: grating button, exposure label,
    ''' threshold label, ROI label. Each label has only a left border, which draws a divider between
    ''' cells. At height 24 and top 478 it fills the bottom of the 502-pixel client area.
    ''' </summary>
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    ''' <summary>
    ''' This viewer is docked Fill and added to Controls before the status strip and menu. WinForms
    ''' docks controls in reverse order, so it gets only the space the strip leaves. Keep that add
    ''' order.
    ''' </summary>
    Friend WithEvents annvwrImageDisplay As VelmeRel.AtalasoftSupport.AnnotateViewer2
    ''' <summary>
    ''' Starts with a fixed caption. Status labels auto-size by default, so the designer width of
    ''' 101 only holds until the text changes.
    ''' </summary>
    Friend WithEvents tsslPhaseAmplitudeThreshold As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Starts with the caption "ROI" and has a left border like its neighbours.
    ''' </summary>
    Friend WithEvents tsslROI As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Its initial text reports the exposure time as "n/a". The label's name refers to the iris, so
    ''' go by the text when searching for it.
    ''' </summary>
    Friend WithEvents tsslCameraIris As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' The split button shows text only, so its resource image is loaded but never drawn.
    ''' </summary>
    Friend WithEvents tssbGrating As System.Windows.Forms.ToolStripSplitButton
    ''' <summary>
    ''' MenuStrip1 is hidden and only serves menu merging. Its File item uses MatchOnly, and the
    ''' save item uses Insert with MergeIndex 1. When merged, the save item lands at position 1 of
    ''' the target's existing File menu instead of adding a second File menu.
    ''' </summary>
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    ''' <summary>
    ''' MatchOnly merging matches this item to the target's item by its Text, "&amp;File". Changing
    ''' that text, including the ampersand, stops the merge from finding the target's File menu.
    ''' </summary>
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The ampersand makes E the access key within the File menu. MergeIndex 1 is a position in the
    ''' target's File menu, not in this strip.
    ''' </summary>
    Friend WithEvents SaveFullFieldImageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' InitializeComponent does not create the fields below. They stay Nothing until assigned, so
    ''' code that uses them must not run before they are set.
    ''' </summary>
    Private myPartTrackingForm As VelmeRel.PartTracking.frmPartTracker
    Private tsslPartTracking As System.Windows.Forms.ToolStripStatusLabel
    Private tsmiAssignModel As System.Windows.Forms.ToolStripMenuItem
    Private tsmiTrackParts As System.Windows.Forms.ToolStripMenuItem
    Private TrackedPartsLayer As Atalasoft.Annotate.UI.LayerAnnotation
    ''' <summary>
    ''' A value field of a nested type. It holds the type's default until assigned.
    ''' </summary>
    Private mSpecializedPartTrackingFunction As frmCamera.SpecializedPartTrackingFunctionValue
    Private tsmiPartTracking As System.Windows.Forms.ToolStripMenuItem
    Private PartTrackingSearchAreaPen As Atalasoft.Annotate.AnnotationPen
    Private mTrackedPartsGroup As VelmeRel.Recipe.Group
    Private annModelOutline As Atalasoft.Annotate.UI.AnnotationUI
    Private ctxmnuModelOutline As System.Windows.Forms.ContextMenuStrip
    Private tsmiSetModel As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This bitmap and CodeScanFailureImage are GDI+ objects. They are not in components, so
    ''' whoever assigns them is responsible for disposing them.
    ''' </summary>
    Private MissingPartImage As System.Drawing.Bitmap
    Private CodeScanFailureImage As System.Drawing.Bitmap
    Private tsslOrientation As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Keyed by Guid, with at most one display window per key. Indexing with an absent key throws
    ''' KeyNotFoundException, while TryGetValue or ContainsKey do not. The dictionary itself is
    ''' Nothing until created.
    ''' </summary>
    Private ResultWindow As System.Collections.Generic.Dictionary(Of System.Guid, Velmerel.StudioControls.frmMultiROIDIsplay)
    ''' <summary>
    ''' The keys are matched by OutputWriter's own Equals and GetHashCode, so two writers that
    ''' compare equal share one entry.
    ''' </summary>
    Private OutputWriters As System.Collections.Generic.Dictionary(Of VelmeRel.Recipe.OutputWriter, Velmerel.StudioControls.frmMultiROIDIsplay)
    ''' <summary>
    ''' A Boolean field starts as False, so administrator-only behaviour is off until this is set.
    ''' </summary>
    Private AdministratorUser As Boolean
    Private StandardPen As Atalasoft.Annotate.AnnotationPen
    Private CalibrationPen As Atalasoft.Annotate.AnnotationPen
    Private AccuracyPen As Atalasoft.Annotate.AnnotationPen
    Private ROIcolor As System.Drawing.Color
    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private AcquisitonStarted As Boolean
    Private mAnnotationController As Atalasoft.Annotate.UI.AnnotationController
    Private TheorecticalFringeHeight As VelmeRel.Utility.Single_w_length
    Private FringeHeightVariation As VelmeRel.Utility.Single_w_nondim
    Private myfrmTrackData As frmBrightnessStdDev
    Private CalibrateDAQFringeHeightToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A Single field starts at 0 until assigned.
    ''' </summary>
    Private AccuracyCheckRoiPAT As Single
    Private CalibratedFringeValue As VelmeRel.Utility.Single_w_length
    ''' <summary>
    ''' RectangleF is a structure, so this field and calFringeValueRectangle are never Nothing.
    ''' Before assignment they equal RectangleF.Empty, which IsEmpty detects.
    ''' </summary>
    Private calDAQFringeHeightRectangle As System.Drawing.RectangleF
    Private calFringeValueRectangle As System.Drawing.RectangleF
    Private calUpperPlane As VelmeRel.dotAnnotateExtensions.AkroRectangleAnnotation
    Private calLowerPlane As VelmeRel.dotAnnotateExtensions.AkroRectangleAnnotation
    Private tsmiAcquire As System.Windows.Forms.ToolStripMenuItem
    Private tsmiSquareROIBounds As System.Windows.Forms.ToolStripMenuItem
    Private myBlockStepHeight As VelmeRel.Utility.Single_w_length
    Private myLabel As VelmeRel.dotAnnotateExtensions.AnnotationLabel
    Private CalibrateFringeValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private EditGratingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Size is a structure that defaults to 0 by 0. Code that scales by its Width or Height gets
    ''' zero until a resolution is stored.
    ''' </summary>
    Private myCameraResolution As System.Drawing.Size
    Private AcquireContextMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private OpenThermalProfilerContextMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private SaveFullFieldImageContextMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Nothing until assigned. String.IsNullOrEmpty treats Nothing and "" alike.
    ''' </summary>
    Private mSaveImagePath As String
    Private myGrating As VelmeRel.Algorithms.Grating
    Private Subscribed As Boolean
    ''' <summary>
    ''' An enum-typed field starts at the member whose value is 0.
    ''' </summary>
    Private mMode As frmCamera.ModeValue
    Private myGlobalKeyboardHook As MouseKeyboardActivityMonitor.KeyboardHookListener
    Private ROISearchAreaLayer As Atalasoft.Annotate.UI.LayerAnnotation
    Private myZoomTool As VelmeRel.AtalasoftSupport.ZoomTool
    Private tsslZoom As System.Windows.Forms.ToolStripStatusLabel
    Private mSearchAreaZoomTarget As VelmeRel.AtalasoftSupport.ZoomTool.ZoomTarget
    Private mRecipeExtentsZoomTarget As VelmeRel.AtalasoftSupport.ZoomTool.ZoomTarget
    Private mRecipeTool As VelmeRel.AtalasoftSupport.RecipeTool
    Private OnDemandRecipeResults As VelmeRel.Recipe.AnalysisResultList
    Private RunRecipeSettings As VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings
    Private tsslLateralResolution As System.Windows.Forms.ToolStripStatusLabel
    Private LateralResolutionDialog As frmLateralResolution
    Private mMaxAmplitude As Single
    Private mPhaseAmplitudeAdjustmentDialog As IfrmPhaseAmplitude
    Private myOrientationDialog As frmOrientationDialog
    Private mEditROIdialog As Velmerel.StudioControls.IEditROIdialog
    Private mAutoSaveSettings As AutosaveSettings
    ''' <summary>
    ''' An Integer field starts at 0.
    ''' </summary>
    Private MeasurementIndex As Integer
    Private NonCalibrateModeWindowTitle As String
    Private lblLiveViewSuspended As System.Windows.Forms.Label
    ''' <summary>
    ''' Point is a structure, so this field and mInitialScrollPosition default to (0, 0) rather than
    ''' Nothing.
    ''' </summary>
    Private mMouseDownLocation As System.Drawing.Point
    Private mInitialScrollPosition As System.Drawing.Point

    ''' <summary>
    ''' RaiseEvent calls handlers one after another on the raising thread. An exception thrown by a
    ''' handler propagates back to the code that raised the event.
    ''' </summary>
    Public Event BeginAcquisition As BeginAcquisitionEventHandler
    ''' <summary>
    ''' When no handler is attached, RaiseEvent for this event does nothing and throws no exception.
    ''' </summary>
    Public Event IsmMeasurementsCompleted As IsmMeasurementsCompletedEventHandler
    ''' <summary>
    ''' Handlers run synchronously in subscription order. A slow handler therefore delays the code
    ''' that raised the event.
    ''' </summary>
    Public Event MeasurementCompleted As MeasurementCompletedEventHandler
End Class
