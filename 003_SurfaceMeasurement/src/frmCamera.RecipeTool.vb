' Connects the camera form's annotation viewer to a recipe tool that edits measurement regions,
' and controls whether live camera frames keep reaching the display. Assigning RecipeTool points
' the tool at the viewer and registers a region-extents zoom target. It also subscribes the form
' to the tool's region, recipe and acquire events, and builds the viewer's context menu from the
' tool's menu plus acquire, zoom, image-save and optional thermal-profiler items. On IMAGER_AZ_2
' equipment, or when ISM is simulated, several recipe-creation and region-adding entries are then
' hidden. Recipe and ZoomTool expose the objects the setter wired up, and SuspendLiveView detaches
' and reattaches the camera image handler.
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Recipe
Imports VelmeRel.Engine

Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate
Imports System.Linq
Imports Atalasoft.Drawing
Imports System.Drawing
Imports System.Windows.Forms
Imports VelmeRel.Algorithms.AxisEnum
Imports VelmeRel.dotAnnotateExtensions
Imports System.Threading
Imports System.Collections.Generic
Imports System.IO
Imports VelmeRel.DFP
Imports System.Runtime.ConstrainedExecution
Imports VelmeRel.MotionSystems
Imports System.ComponentModel
Imports Microsoft.Win32
Imports VelmeRel.Engine.ResultSummary


Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

    Public Event UpdateMetadataSettingsWindow As UpdateMetadataSettingsWindowEventHandler
    Public Event ShowMetadataSettingsWindow As ShowMetadataSettingsWindowEventHandler
    Public Event ShowCameraControlWindow As ShowCameraControlWindowEventHandler
    Public Event CenterMe As CenterMeEventHandler
    Public Event LaunchThermalProfiler As LaunchThermalProfilerEventHandler
    Public Event RecipeAnalyzed As RecipeAnalyzedEventHandler
    Public Event ExportGaugeResultSummary As ExportGaugeResultSummaryEventHandler
    Public Event ResetGaugeSummary As ResetGaugeSummaryEventHandler

    Private WithEvents DelayTimer As System.Windows.Forms.Timer
    Private WithEvents ctxmnuAnnotateViewer As ContextMenuStrip
    ''' <summary>
    ''' WithEvents lets members of this class attach to this region-of-interest annotation's events
    ''' with Handles clauses.
    ''' </summary>
    Private WithEvents myRegionOfInterest As AkroRectangleAnnotation


    ''' <summary>
    ''' Front end to the recipe and all the region editing functionality
    ''' </summary>
    ''' <remarks>Exposed only to protect from bad programming</remarks>
    Public Property RecipeTool As RecipeTool
        Get
            Return mRecipeTool
        End Get

        Set(value As RecipeTool)
            Dim subMenuCollection As ToolStripItemCollection

            ' The field is stored before any wiring, since every later step and the Recipe
            ' property read through mRecipeTool.
            mRecipeTool = value
            ' Gives the tool the form's annotation viewer, which is the same control whose context
            ' menu is replaced further down.
            mRecipeTool.Viewer = annvwrImageDisplay

            ' Add the specific zoom targets
            mRecipeExtentsZoomTarget = New ZoomTool.ZoomTarget("Region Extents", False, True)
            ' Registering the target in myZoomTool's list makes "Region Extents" one of the
            ' choices the zoom tool can zoom to.
            myZoomTool.TargetList.Add(mRecipeExtentsZoomTarget)

            ' The form reacts to the tool's selection, layout, zoom, new-recipe, load, save,
            ' editor-dialog, acquire and menu-opening events through these handlers.
            AddHandler mRecipeTool.RegionSelectionChanged, AddressOf Me.mRecipeTool_RegionSelectionChanged
            AddHandler mRecipeTool.RegionLayoutChanged, AddressOf Me.mRecipeTool_RegionLayoutChanged
            AddHandler mRecipeTool.ZoomToRegion, AddressOf Me.mRecipeTool_ZoomToRegion
            AddHandler mRecipeTool.ContextMenu_NewRecipe_Click, AddressOf Me.mRecipeTool_ContextMenu_NewRecipe_Click
            AddHandler mRecipeTool.RecipeLoaded, AddressOf Me.mRecipeTool_RecipeLoaded
            AddHandler mRecipeTool.RecipeSaved, AddressOf Me.mRecipeTool_RecipeSaved
            AddHandler mRecipeTool.RecipeEditorDialogOpening, AddressOf Me.mRecipeTool_RecipeEditorDialogOpening
            AddHandler mRecipeTool.RecipeEditorDialogClosed, AddressOf Me.mRecipeTool_RecipeEditorDialogClosed
            AddHandler mRecipeTool.Acquire, AddressOf Me.mRecipeTool_Acquire
            AddHandler mRecipeTool.ContextMenuStrip.Opening, AddressOf Me.mRecipeTool_ContextMenuStrip_Opening

            mRecipeTool.Visible = True

            ' Add Acquire option to the context menu at the top
            mRecipeTool.ContextMenuStrip.Items.Insert(0, New ToolStripSeparator())
            ' Both inserts use index 0, so the separator added first is pushed down and the menu
            ' starts with Acquire, then the separator, then the tool's own items.
            mRecipeTool.ContextMenuStrip.Items.Insert(0, AcquireContextMenuItem)

            ' Add the zoom tool at the bottom
            mRecipeTool.ContextMenuStrip.Items.Add(New ToolStripSeparator())
            mRecipeTool.ContextMenuStrip.Items.Add(myZoomTool.ContextMenuStripItem)
            mRecipeTool.ContextMenuStrip.Items.Add(SaveFullFieldImageContextMenuItem)

            ' The thermal profiler item is created only when the engine supports thermal profiling
            ' and ISM is not simulated; otherwise this code does not create it or add it to the
            ' menu.
            If (AnalysisEngine.singleton.supportsThermalProfiling() And Not Globals.Singleton.SimulateISM) Then
                ' Add OpenThermalProfilerContextMenuItem to end of menu
                OpenThermalProfilerContextMenuItem = New ToolStripMenuItem("Open Thermal Profiler...", Nothing, AddressOf OpenThermalProfilerContextMenuItem_Click)
                mRecipeTool.ContextMenuStrip.Items.Add(OpenThermalProfilerContextMenuItem)
            End If

            ' Replace the annotate viewer's context menu strip
            annvwrImageDisplay.ContextMenuStrip = mRecipeTool.ContextMenuStrip

            ' Each lookup below matches a caption exactly and casts the first hit, so the tool's
            ' menu must contain items with these texts for the hiding to work.
            If (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.IMAGER_AZ_2 Or Globals.Singleton.SimulateISM) Then

                'Get the File Menu
                Dim fileMenu = CType(mRecipeTool.ContextMenuStrip.Items.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "File").FirstOrDefault(), ToolStripMenuItem)

                'Hide New
                CType(fileMenu.DropDownItems.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "New").FirstOrDefault(), ToolStripMenuItem).Visible = False

                'Hide the first separator
                CType(fileMenu.DropDownItems.Cast(Of ToolStripItem)().
                    Where(Function(x) x.GetType() Is GetType(ToolStripSeparator)).FirstOrDefault(), ToolStripSeparator).Visible = False

                'Hide Import Partition
                CType(fileMenu.DropDownItems.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "Import Partition...").FirstOrDefault(), ToolStripMenuItem).Visible = False

                'Hide Add Region 
                With CType(mRecipeTool.ContextMenuStrip.Items.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "Add Region...").FirstOrDefault(), ToolStripMenuItem)
                    .Visible = False
                    ' Hiding the item leaves its shortcut assigned, so the shortcut is cleared as
                    ' well to keep the key combination from adding a region.
                    .ShortcutKeys = Keys.None
                End With

                'Hide Paste
                CType(mRecipeTool.ContextMenuStrip.Items.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "Paste").FirstOrDefault(), ToolStripMenuItem).Visible = False

                'Hide Prefix 
                CType(mRecipeTool.ContextMenuStrip.Items.Cast(Of ToolStripItem)().
                    Where(Function(x) x.Text = "Default ROI Prefix...").FirstOrDefault(), ToolStripMenuItem).Visible = False
            End If
        End Set
    End Property

    Public ReadOnly Property Recipe As akx_recipe
        Get
            ' Reads through mRecipeTool, so RecipeTool must be assigned before this property is
            ' used.
            Return mRecipeTool.Recipe
        End Get
    End Property
    ''' <summary>
    ''' Passing True freezes the display by detaching Engine_CAMERA_IMAGE from the camera image
    ''' event and overlaying lblLiveViewSuspended; passing False reverses both steps.
    ''' </summary>
    Public Sub SuspendLiveView(state As Boolean)
        Dim annViewerControls As Control.ControlCollection = annvwrImageDisplay.Controls
        If state = True Then
            ' The label's presence among the viewer's controls acts as the suspended flag.
            ' Repeated True calls therefore detach the handler only once, and a False call without
            ' a prior suspension adds no handler.
            If annViewerControls.Contains(lblLiveViewSuspended) = False Then
                RemoveHandler EventMgr.singleton.CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
                annViewerControls.Add(lblLiveViewSuspended)
            End If
        Else
            If annViewerControls.Contains(lblLiveViewSuspended) Then
                annViewerControls.Remove(lblLiveViewSuspended)
                AddHandler EventMgr.singleton.CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the same zoom tool that holds the region-extents target and whose menu item was
    ''' added to the recipe context menu.
    ''' </summary>
    Public ReadOnly Property ZoomTool As ZoomTool
        Get
            Return myZoomTool
        End Get
    End Property


End Class
