' Displays the live feed of two or four DIC cameras in a grid of annotate viewers and starts
' full-field acquisitions from them. The constructor reads the driver's DICCameraGroup to decide
' which viewers, zoom tools, context menus and "suspended" labels exist, sizes the window from the
' screen and camera resolution, and shows one still grab. StartLiveView then allocates shared
' Atalasoft images in Globals and hands their pixel memory to the camera driver's continuous grab.
' After that, CAMERA_IMAGE events only repaint the viewers. Acquire sends the engine an on-demand
' recipe, and the ANALYSIS_END event brings the result back to open a frmDICimages window; engine
' events are marshalled onto the form's thread with Invoke and ignored while the form is hidden.
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Controls
Imports VelmeRel.Recipe
Imports VelmeRel.License
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Memory
Imports Atalasoft.Imaging.ImageProcessing.Transforms
Imports Atalasoft.Imaging.WinControls
Imports System.Drawing.Drawing2D
Imports VelmeRel.AtalasoftSupport
Imports Atalasoft.Imaging.ImageProcessing.Convolution
Imports VelmeRel.Timing
Imports VelmeRel.Utility


''' <summary>
''' Most handlers re-read DriverMgr's DICCameraGroup to decide which viewer fields are non-null, so
''' that value must not change while the form exists. Left and Right viewers are always created
''' together, as are Front and Back, and many handlers rely on that pairing.
''' </summary>
Public Class frmDICcameras

    ''' <summary>
    ''' Raised when the camera exposure status label is clicked; the form does not open the camera
    ''' control window itself.
    ''' </summary>
    Public Event ShowCameraControlWindow(ByVal sender As Object)
    ''' <summary>
    ''' Raised after a zoom tool's window reset has restored the size and auto-zoom, so that the
    ''' listener can recenter the images.
    ''' </summary>
    Public Event CenterMe(ByVal sender As Object)

    ''' <summary>
    ''' Win32 message for a double-click in the non-client area; WndProc compares its WParam with
    ''' HTCAPTION to recognise a double-click on the title bar.
    ''' </summary>
    Private Const WM_NCLBUTTONDBLCLK As Integer = &HA3
    Private Const HTCAPTION As Integer = 2

    Private ctxmnuLeftAnnotateViewer As System.Windows.Forms.ContextMenuStrip
    Private ctxmnuRightAnnotateViewer As System.Windows.Forms.ContextMenuStrip
    Private ctxmnuFrontAnnotateViewer As System.Windows.Forms.ContextMenuStrip
    Private ctxmnuBackAnnotateViewer As System.Windows.Forms.ContextMenuStrip
    Private tsmiLeftAcquire As ToolStripMenuItem
    Private tsmiRightAcquire As ToolStripMenuItem
    Private tsmiFrontAcquire As ToolStripMenuItem
    Private tsmiBackAcquire As ToolStripMenuItem

    Private LiveViewContextMenuItem As ToolStripMenuItem
    Private myCameraControl As frmCameraControl

    Private myLeftImage As Intensity16 ' For snapshot
    Private myRightImage As Intensity16 ' For snapshot

    Private mSaveImagePath As String

    ''' <summary>
    ''' Set by StartLiveView the first time it subscribes to the engine events, so that repeated
    ''' calls do not add the handlers a second time.
    ''' </summary>
    Private Subscribed As Boolean
    ''' <summary>
    ''' Camera driver taken from DriverMgr in the constructor; its resolution drives the zoom and
    ''' window size, and its grab supplies the first still images.
    ''' </summary>
    Private myCamera As ICameraDriver

    ''' <summary>
    ''' Overlay labels that SuspendLiveView adds to each viewer's Controls while live view is
    ''' suspended; they exist only for the camera pair configured.
    ''' </summary>
    Private lblLeftLiveViewSuspended As Label
    Private lblRightLiveViewSuspended As Label

    Private lblFrontLiveViewSuspended As Label
    Private lblBackLiveViewSuspended As Label

    ''' <summary>
    ''' One ZoomTool per viewer, created only for the configured camera pair; the matching public
    ''' properties return Nothing for the other pair.
    ''' </summary>
    Private mLeftZoomTool As ZoomTool
    Private mRightZoomTool As ZoomTool

    Private mFrontZoomTool As ZoomTool
    Private mBackZoomTool As ZoomTool

    Private tsslZoom As System.Windows.Forms.ToolStripStatusLabel

    ''' <summary>
    ''' Client size computed once in the constructor from the zoom factor; myZoomTool_WindowReset
    ''' returns the window to this size.
    ''' </summary>
    Private DefaultDicCamerasWindowSize As Size

    ''' <summary>
    ''' Check items that are kept mirrored across all viewers by the four IncludeTargetDotInfo click
    ''' handlers; the ANALYSIS_END handler reads one of them to decide what frmDICimages shows.
    ''' </summary>
    Private tsmiLeftIncludeTargetDotInfo As System.Windows.Forms.ToolStripMenuItem
    Private tsmiRightIncludeTargetDotInfo As System.Windows.Forms.ToolStripMenuItem
    Private tsmiFrontIncludeTargetDotInfo As System.Windows.Forms.ToolStripMenuItem
    Private tsmiBackIncludeTargetDotInfo As System.Windows.Forms.ToolStripMenuItem

    Private TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private annvwrLeftCamera As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrRightCamera As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrFrontCamera As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrBackCamera As Atalasoft.Annotate.UI.AnnotateViewer
    ''' <summary>
    ''' Blank viewer created only for two-camera groups, where it is placed in the layout alongside
    ''' the two real viewers.
    ''' </summary>
    Private annvwrDummy As Atalasoft.Annotate.UI.AnnotateViewer
    Private StatusStrip1 As System.Windows.Forms.StatusStrip
    ''' <summary>
    ''' Shows the exposure percentage when the camera has a ShutterSpeed property; clicking it
    ''' raises ShowCameraControlWindow.
    ''' </summary>
    Friend tsslCameraIris As System.Windows.Forms.ToolStripStatusLabel

#Region "Public Properties"
    ''' <summary>
    ''' Each zoom tool property returns Nothing when its camera pair is not part of the configured
    ''' group, so callers must check before use.
    ''' </summary>
    Public ReadOnly Property LeftZoomTool() As ZoomTool
        Get
            Return Me.mLeftZoomTool
        End Get
    End Property

    Public ReadOnly Property RightZoomTool() As ZoomTool
        Get
            Return Me.mRightZoomTool
        End Get
    End Property

    Public ReadOnly Property FrontZoomTool() As ZoomTool
        Get
            Return Me.mFrontZoomTool
        End Get
    End Property

    Public ReadOnly Property BackZoomTool() As ZoomTool
        Get
            Return Me.mBackZoomTool
        End Get
    End Property
#End Region


#Region "Public Subroutines"

    ''' <summary>
    ''' Builds everything in code because the number and arrangement of viewers depend on the camera
    ''' group. The steps follow a fixed order: the status strip first (its height feeds the window
    ''' size), then the viewers, layout and sizing, a single still grab, the exposure setup, the
    ''' per-pair menus and tools, live view, and finally the zoom label.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Created before the status strip so that it can be placed in the strip's item list when
        ' the strip is built.
        tsslCameraIris = New ToolStripStatusLabel()
        AddHandler tsslCameraIris.Click, AddressOf tsslCameraIris_Click
        Me.tsslCameraIris.Size = New System.Drawing.Size(174, 17)
        Me.tsslCameraIris.Text = "Camera Exposure Time"

        ' The strip is given a height of 22 here, and the layout branches below add
        ' StatusStrip1.Height to the window height.
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        AddHandler StatusStrip1.Click, AddressOf StatusStrip1_Click
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {tsslCameraIris})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 500)
        Me.StatusStrip1.Size = New System.Drawing.Size(1311, 22)
        Me.StatusStrip1.Text = "StatusStrip1"

        ' Left/Right viewers exist for Left_Right and All_Four. Each gets the shared click, mouse
        ' and F12 handlers plus its own zoom and scroll handlers, which keep it in step with the
        ' Right viewer.
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            Me.annvwrLeftCamera = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler Me.annvwrLeftCamera.Click, AddressOf Me.annvwr_Click
            AddHandler Me.annvwrLeftCamera.MouseDown, AddressOf Me.annvwr_MouseDown
            AddHandler Me.annvwrLeftCamera.KeyDown, AddressOf Me.annvwr_KeyDown
            AddHandler Me.annvwrLeftCamera.ZoomChanged, AddressOf Me.annvwrLeftCamera_ZoomChanged
            AddHandler Me.annvwrLeftCamera.ScrollChanged, AddressOf Me.annvwrLeftCamera_ScrollChanged
            AddHandler Me.annvwrLeftCamera.Scrolling, AddressOf Me.annvwrLeftCamera_Scrolling
            Me.annvwrLeftCamera.BackColor = Color.Chartreuse
            Me.annvwrLeftCamera.Dock = DockStyle.Fill

            Me.annvwrRightCamera = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler Me.annvwrRightCamera.Click, AddressOf Me.annvwr_Click
            AddHandler Me.annvwrRightCamera.MouseDown, AddressOf Me.annvwr_MouseDown
            AddHandler Me.annvwrRightCamera.KeyDown, AddressOf Me.annvwr_KeyDown
            AddHandler Me.annvwrRightCamera.ZoomChanged, AddressOf Me.annvwrRightCamera_ZoomChanged
            AddHandler Me.annvwrRightCamera.ScrollChanged, AddressOf Me.annvwrRightCamera_ScrollChanged
            AddHandler Me.annvwrRightCamera.Scrolling, AddressOf Me.annvwrRightCamera_Scrolling
            Me.annvwrRightCamera.BackColor = Color.Chartreuse
            Me.annvwrRightCamera.Dock = DockStyle.Fill
        End If

        ' Front/Back viewers exist for Top_Bottom and All_Four. They are wired the same way as
        ' Left/Right, with their scroll handlers pairing Front with Back.
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            Me.annvwrFrontCamera = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler Me.annvwrFrontCamera.Click, AddressOf Me.annvwr_Click
            AddHandler Me.annvwrFrontCamera.MouseDown, AddressOf Me.annvwr_MouseDown
            AddHandler Me.annvwrFrontCamera.KeyDown, AddressOf Me.annvwr_KeyDown
            AddHandler Me.annvwrFrontCamera.ZoomChanged, AddressOf Me.annvwrFrontCamera_ZoomChanged
            AddHandler Me.annvwrFrontCamera.ScrollChanged, AddressOf Me.annvwrFrontCamera_ScrollChanged
            AddHandler Me.annvwrFrontCamera.Scrolling, AddressOf Me.annvwrFrontCamera_Scrolling
            Me.annvwrFrontCamera.BackColor = Color.Chartreuse
            Me.annvwrFrontCamera.Dock = DockStyle.Fill

            Me.annvwrBackCamera = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler Me.annvwrBackCamera.Click, AddressOf Me.annvwr_Click
            AddHandler Me.annvwrBackCamera.MouseDown, AddressOf Me.annvwr_MouseDown
            AddHandler Me.annvwrBackCamera.KeyDown, AddressOf Me.annvwr_KeyDown
            AddHandler Me.annvwrBackCamera.ZoomChanged, AddressOf Me.annvwrBackCamera_ZoomChanged
            AddHandler Me.annvwrBackCamera.ScrollChanged, AddressOf Me.annvwrBackCamera_ScrollChanged
            AddHandler Me.annvwrBackCamera.Scrolling, AddressOf Me.annvwrBackCamera_Scrolling
            Me.annvwrBackCamera.BackColor = Color.Chartreuse
            Me.annvwrBackCamera.Dock = DockStyle.Fill
        End If

        ' The dummy viewer is created only for the two-camera groups; All_Four fills its grid with
        ' the four real viewers and never uses it.
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Then
            Me.annvwrDummy = New Atalasoft.Annotate.UI.AnnotateViewer()
            Me.annvwrDummy.BackColor = SystemColors.Control
            Me.annvwrDummy.Dock = DockStyle.Fill
            Me.annvwrDummy.ForeColor = System.Drawing.Color.Black
        End If

        ' Resolution is read once here; all three layout branches scale it by the same zoom factor
        ' to size the viewers and the window.
        myCamera = DriverMgr.singleton().drv_camera()
        Dim origRes As Size
        origRes = myCamera.resolution

        ' Setup how to layout the camera viewers.
        ' We want to do it here in code, because the way we lay out the cameras depends on configuration settings
        ' that could change without warning in Mongo and we don't want to fall over if that happens in the
        ' known-but-impossible state of having one camera or three cameras in a configuration.
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        AddHandler Me.TableLayoutPanel1.Click, AddressOf Me.TableLayoutPanel1_Click
        Dim zoom As Single
        Dim dicViewerSize As Size
        ' Each branch sets the grid, picks a zoom factor that fits two or three images across the
        ' primary screen, truncates it to two decimals, and derives the default client size from
        ' it.
        Select Case DriverMgr.singleton().drv_camera().DICCameraGroup
            Case ICameraDriver.DICCameraGroupEnum.Left_Right
                Me.TableLayoutPanel1.ColumnCount = 3
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 0))
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrRightCamera, 0, 0)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrDummy, 0, 0)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrLeftCamera, 0, 0)
                Me.TableLayoutPanel1.RowCount = 1
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))

                ' Two images side by side must fit the screen width less a margin of 60. For
                ' example, a 1920-wide screen and a 640x480 camera give (1920-60)/1280 = 1.453125,
                ' truncated to 1.45, so each viewer is 928x696.
                zoom = CSng(((System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Width - 60) / (origRes.Width * 2)))
                zoom = CSng(Math.Floor(zoom * 100) / 100)    ' Apply zoom factor to two decimal places
                dicViewerSize = New Size(CInt(origRes.Width * zoom), CInt(origRes.Height * zoom))

                ' The width is two viewers; the height is one viewer plus the status strip, so
                ' 928x696 viewers give a 1856x718 window.
                Me.DefaultDicCamerasWindowSize = New Size(dicViewerSize.Width * 2, dicViewerSize.Height + Me.StatusStrip1.Height)

            Case ICameraDriver.DICCameraGroupEnum.Top_Bottom
                Me.TableLayoutPanel1.ColumnCount = 1
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
                Me.TableLayoutPanel1.RowCount = 3
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0))
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrFrontCamera, 0, 0)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrDummy, 0, 0)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrBackCamera, 0, 0)

                ' Two images stacked must fit the screen height less 150. For example, a 1080-high
                ' screen and a 640x480 camera give 930/960 = 0.96875, truncated to 0.96, so each
                ' viewer is 614x461 after CInt rounding.
                zoom = CSng(((System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Height - 150) / (origRes.Height * 2)))
                zoom = CSng(Math.Floor(zoom * 100) / 100)    ' Apply zoom factor to two decimal places
                dicViewerSize = New Size(CInt(origRes.Width * zoom), CInt(origRes.Height * zoom))

                ' The width is one viewer and the height is two viewers plus the strip, so 614x461
                ' gives 614x944.
                Me.DefaultDicCamerasWindowSize = New Size(dicViewerSize.Width, dicViewerSize.Height * 2 + Me.StatusStrip1.Height)

            Case ICameraDriver.DICCameraGroupEnum.All_Four
                Me.TableLayoutPanel1.ColumnCount = 3
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.4!))
                Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
                Me.TableLayoutPanel1.RowCount = 3
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.4!))
                Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrBackCamera, 1, 0)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrLeftCamera, 0, 1)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrRightCamera, 2, 1)
                Me.TableLayoutPanel1.Controls.Add(Me.annvwrFrontCamera, 1, 2)

                ' Three rows of images must fit the screen height less 150. For example, a
                ' 1080-high screen and a 480-high camera give 930/1440 = 0.6458, truncated to
                ' 0.64, so each viewer is 410x307.
                zoom = CSng(((System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Height - 150) / (origRes.Height * 3)))
                zoom = CSng(Math.Floor(zoom * 100) / 100)    ' Apply zoom factor to two decimal places
                dicViewerSize = New Size(CInt(origRes.Width * zoom), CInt(origRes.Height * zoom))

                ' Three columns plus 2 pixels by three rows plus the strip, so 410x307 viewers
                ' give a 1232x943 window. Each viewer takes one edge cell of the 3x3 grid around
                ' an empty centre.
                Me.DefaultDicCamerasWindowSize = New Size(dicViewerSize.Width * 3 + 2, dicViewerSize.Height * 3 + Me.StatusStrip1.Height)
        End Select

        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Controls.Add(Me.TableLayoutPanel1)

        Me.Controls.Add(Me.StatusStrip1)

        ' Setting the client size after adding the panel and strip lets the docked table fill
        ' whatever remains above the strip.
        Me.ClientSize = Me.DefaultDicCamerasWindowSize

        ' Initialize anything we are going to use from the camera before the image capture process.
        Dim dataList As List(Of Intensity16)
        ' The grab list is indexed in group order: Left and Right at 0 and 1, or Front and Back at
        ' 0 and 1 for Top_Bottom, and Left, Right, Front, Back at 0 to 3 for All_Four. These
        ' stills show until StartLiveView replaces the images.
        dataList = myCamera.grab()
        Select Case DriverMgr.singleton().drv_camera().DICCameraGroup
            Case ICameraDriver.DICCameraGroupEnum.Left_Right
                CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(0))
                CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(1))
            Case ICameraDriver.DICCameraGroupEnum.Top_Bottom
                CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(0))
                CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(1))
            Case ICameraDriver.DICCameraGroupEnum.All_Four
                CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(0))
                CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(1))
                CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(2))
                CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = ImageFromGrab(dataList(3))
        End Select

        ' Setup default iris/shutter/exposure settings

        If myCamera.global_properties.exists("ShutterSpeed") Then
            ' The stored iris percentage is scaled by frmCameraControl's factor into the driver's
            ' ShutterSpeed units, while the label shows the unscaled percentage. Cameras without
            ' that property keep the default label text.
            myCamera.global_properties("ShutterSpeed").set(UserConfiguration.Singleton().Iris * frmCameraControl.BrightnessParameter_ScaleFactor)
            Me.tsslCameraIris.Visible = True
            Me.tsslCameraIris.Text = "Camera Exposure: " & UserConfiguration.Singleton().Iris & "%"
        End If


        ' These copy the user's choices for marking saturated and dark pixels into the driver
        ' before the live grab starts.
        DriverMgr.singleton().drv_camera().ShowSaturatedPixels = UserConfiguration.Singleton().ColorSaturatedPixels
        DriverMgr.singleton().drv_camera().ShowDarkPixels = UserConfiguration.Singleton().ColorDarkPixels

        ' Setup live viewing
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            ' zoom tool setup
            Me.mLeftZoomTool = New ZoomTool()
            ' The WindowReset events of all four zoom tools go to one handler, which resets the
            ' whole window rather than only the sending viewer.
            Me.mLeftZoomTool.Viewer = Me.annvwrLeftCamera
            AddHandler Me.mLeftZoomTool.WindowReset, AddressOf Me.myZoomTool_WindowReset

            Me.mRightZoomTool = New ZoomTool()
            Me.mRightZoomTool.Viewer = Me.annvwrRightCamera
            AddHandler Me.mRightZoomTool.WindowReset, AddressOf Me.myZoomTool_WindowReset

            ' Setup context menus for the left/right viewers.
            Me.ctxmnuLeftAnnotateViewer = New ContextMenuStrip
            Me.ctxmnuRightAnnotateViewer = New ContextMenuStrip
            ' Both Acquire items share tsmiAcquire_Click. The F12 text is display only; the key
            ' itself is handled in annvwr_KeyDown.
            Me.tsmiLeftAcquire = New ToolStripMenuItem("Acquire...", Nothing, New EventHandler(AddressOf Me.tsmiAcquire_Click))
            Me.tsmiLeftAcquire.ShortcutKeyDisplayString = "F12"
            Me.tsmiRightAcquire = New ToolStripMenuItem("Acquire...", Nothing, New EventHandler(AddressOf Me.tsmiAcquire_Click))
            Me.tsmiRightAcquire.ShortcutKeyDisplayString = "F12"
            Me.ctxmnuLeftAnnotateViewer.Items.Add(Me.tsmiLeftAcquire)
            Me.ctxmnuRightAnnotateViewer.Items.Add(Me.tsmiRightAcquire)
            Me.annvwrLeftCamera.ContextMenuStrip = Me.ctxmnuLeftAnnotateViewer
            Me.annvwrRightCamera.ContextMenuStrip = Me.ctxmnuRightAnnotateViewer

            ' center the image in the view
            CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Scrollport).Centered = True
            ' Centering keeps the image in the middle of the viewer when the image is smaller than
            ' the viewer at the current zoom.
            CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Scrollport).Centered = True

            ' Setup context menu items to pass a parameter value to the frmDICimages constructor, to indicate whether
            ' or not to include targetdot info in the frmDICimages image and result (via annotation).
            Me.tsmiLeftIncludeTargetDotInfo = CType(Me.ctxmnuLeftAnnotateViewer.Items.Add("Include target dot info in result", Nothing, AddressOf Me.tsmiLeftIncludeTargetDotInfo_Click), System.Windows.Forms.ToolStripMenuItem)
            ' The items start checked, and CheckOnClick lets the menu toggle them before the click
            ' handlers copy the new state to the other viewers' items.
            CType(Me.tsmiLeftIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).Checked = True
            CType(Me.tsmiLeftIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).CheckOnClick = True
            Me.tsmiRightIncludeTargetDotInfo = CType(Me.ctxmnuRightAnnotateViewer.Items.Add("Include target dot info in result", Nothing, AddressOf Me.tsmiRightIncludeTargetDotInfo_Click), System.Windows.Forms.ToolStripMenuItem)
            CType(Me.tsmiRightIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).Checked = True
            CType(Me.tsmiRightIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).CheckOnClick = True

            ' The zoom tool provides its own menu item, which is appended after the Acquire and
            ' target-dot items.
            Me.ctxmnuLeftAnnotateViewer.Items.Add(CType(Me.mLeftZoomTool.ContextMenuStripItem, System.Windows.Forms.ToolStripItem))
            Me.ctxmnuRightAnnotateViewer.Items.Add(CType(Me.mRightZoomTool.ContextMenuStripItem, System.Windows.Forms.ToolStripItem))

            ' Setup text for what is shown in the annViewer upon camera suspension after the camera is parked

            Me.lblLeftLiveViewSuspended = New Label
            ' The label is docked to fill, so once SuspendLiveView adds it to a viewer it covers
            ' the whole image area.
            Me.lblLeftLiveViewSuspended.Text = "Live View Suspended"
            Me.lblLeftLiveViewSuspended.Dock = DockStyle.Fill
            Me.lblLeftLiveViewSuspended.TextAlign = ContentAlignment.MiddleCenter
            Me.lblLeftLiveViewSuspended.Font = New Drawing.Font(Me.lblLeftLiveViewSuspended.Font.FontFamily, 24)
            Me.lblRightLiveViewSuspended = New Label
            ' The Right label copies the Left label's settings, and both labels use the same Font
            ' object.
            Me.lblRightLiveViewSuspended.Text = Me.lblLeftLiveViewSuspended.Text
            Me.lblRightLiveViewSuspended.Dock = Me.lblLeftLiveViewSuspended.Dock
            Me.lblRightLiveViewSuspended.TextAlign = Me.lblLeftLiveViewSuspended.TextAlign
            Me.lblRightLiveViewSuspended.Font = Me.lblLeftLiveViewSuspended.Font

        End If ' Left_Right or All_Four


        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then

            ' zoom tool setup
            Me.mFrontZoomTool = New ZoomTool()
            ' Front/Back zoom tools share the Left/Right reset handler, so a reset from any viewer
            ' restores all of them.
            Me.mFrontZoomTool.Viewer = Me.annvwrFrontCamera
            AddHandler Me.mFrontZoomTool.WindowReset, AddressOf Me.myZoomTool_WindowReset

            Me.mBackZoomTool = New ZoomTool()
            Me.mBackZoomTool.Viewer = Me.annvwrBackCamera
            AddHandler Me.mBackZoomTool.WindowReset, AddressOf Me.myZoomTool_WindowReset

            ' Setup context menus for the front/back viewers.
            Me.ctxmnuFrontAnnotateViewer = New ContextMenuStrip
            Me.ctxmnuBackAnnotateViewer = New ContextMenuStrip
            Me.tsmiFrontAcquire = New ToolStripMenuItem("Acquire...", Nothing, New EventHandler(AddressOf Me.tsmiAcquire_Click))
            Me.tsmiFrontAcquire.ShortcutKeyDisplayString = "F12"
            Me.tsmiBackAcquire = New ToolStripMenuItem("Acquire...", Nothing, New EventHandler(AddressOf Me.tsmiAcquire_Click))
            Me.tsmiBackAcquire.ShortcutKeyDisplayString = "F12"
            Me.ctxmnuFrontAnnotateViewer.Items.Add(Me.tsmiFrontAcquire)
            Me.ctxmnuBackAnnotateViewer.Items.Add(Me.tsmiBackAcquire)
            Me.annvwrFrontCamera.ContextMenuStrip = Me.ctxmnuFrontAnnotateViewer
            Me.annvwrBackCamera.ContextMenuStrip = Me.ctxmnuBackAnnotateViewer

            ' center the image in the view
            CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Scrollport).Centered = True
            CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Scrollport).Centered = True

            ' Setup context menu items to pass a parameter value to the frmDICimages constructor, to indicate whether
            ' or not to include targetdot info in the frmDICimages image and result (via annotation).
            Me.tsmiFrontIncludeTargetDotInfo = CType(Me.ctxmnuFrontAnnotateViewer.Items.Add("Include target dot info in result", Nothing, AddressOf Me.tsmiFrontIncludeTargetDotInfo_Click), System.Windows.Forms.ToolStripMenuItem)
            CType(Me.tsmiFrontIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).Checked = True
            CType(Me.tsmiFrontIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).CheckOnClick = True
            Me.tsmiBackIncludeTargetDotInfo = CType(Me.ctxmnuBackAnnotateViewer.Items.Add("Include target dot info in result", Nothing, AddressOf Me.tsmiBackIncludeTargetDotInfo_Click), System.Windows.Forms.ToolStripMenuItem)
            CType(Me.tsmiBackIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).Checked = True
            CType(Me.tsmiBackIncludeTargetDotInfo, System.Windows.Forms.ToolStripMenuItem).CheckOnClick = True

            Me.ctxmnuFrontAnnotateViewer.Items.Add(CType(Me.mFrontZoomTool.ContextMenuStripItem, System.Windows.Forms.ToolStripItem))
            Me.ctxmnuBackAnnotateViewer.Items.Add(CType(Me.mBackZoomTool.ContextMenuStripItem, System.Windows.Forms.ToolStripItem))

            ' Setup text for what is shown in the annViewer upon camera suspension after the camera is parked

            Me.lblFrontLiveViewSuspended = New Label
            Me.lblFrontLiveViewSuspended.Text = "Live View Suspended"
            Me.lblFrontLiveViewSuspended.Dock = DockStyle.Fill
            Me.lblFrontLiveViewSuspended.TextAlign = ContentAlignment.MiddleCenter
            Me.lblFrontLiveViewSuspended.Font = New Drawing.Font(Me.lblFrontLiveViewSuspended.Font.FontFamily, 24)
            Me.lblBackLiveViewSuspended = New Label
            Me.lblBackLiveViewSuspended.Text = Me.lblFrontLiveViewSuspended.Text
            Me.lblBackLiveViewSuspended.Dock = Me.lblFrontLiveViewSuspended.Dock
            Me.lblBackLiveViewSuspended.TextAlign = Me.lblFrontLiveViewSuspended.TextAlign
            Me.lblBackLiveViewSuspended.Font = Me.lblFrontLiveViewSuspended.Font

        End If ' Top_Bottom or All_Four

        ' This must follow the viewer creation, because StartLiveView binds the shared Globals
        ' images to whichever viewers are non-null.
        StartLiveView()

        ' Setup status bar labels

        Me.tsslZoom = New System.Windows.Forms.ToolStripStatusLabel
        ' The label is filled at once from the viewers' current Zoom, because ZoomChanged events
        ' fired earlier were skipped while tsslZoom was still Nothing.
        Me.UpdateZoomStatusLabel()
        Me.tsslZoom.BorderSides = ToolStripStatusLabelBorderSides.Right
        ' Inserting at index 0 places the zoom text before the exposure label in the strip.
        Me.StatusStrip1.Items.Insert(0, Me.tsslZoom)

    End Sub

    ''' <summary>
    ''' Converts one grabbed Intensity16 frame to a Bitmap through Matrix16.make_bitmap and builds
    ''' an AtalaImage from it. The Using block disposes the Bitmap when the function returns.
    ''' </summary>
    Private Shared Function ImageFromGrab(ByVal data As Intensity16) As AtalaImage
        Using bmp As Bitmap = CType(data, Matrix16).make_bitmap
            Return AtalaImage.FromBitmap(bmp)
        End Using
    End Function

    ' If one of the camera view include settings is changed, make sure the other(s) are the same, so that the user experience
    ' is the same regardless of what viewer was right-clicked to tweak the settings.

    Private Sub tsmiLeftIncludeTargetDotInfo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Left camera include-targetdot-info event handler; either of the left viewers must be showing.
        Me.tsmiRightIncludeTargetDotInfo.Checked = Me.tsmiLeftIncludeTargetDotInfo.Checked
        ' Right needs no check, because it is always created together with Left. Front and Back
        ' exist only for All_Four here, hence the null checks.
        If Not (Me.tsmiFrontIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiFrontIncludeTargetDotInfo.Checked = Me.tsmiLeftIncludeTargetDotInfo.Checked
        End If
        If Not (Me.tsmiBackIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiBackIncludeTargetDotInfo.Checked = Me.tsmiLeftIncludeTargetDotInfo.Checked
        End If
    End Sub

    ''' <summary>
    ''' This mirrors the Left handler: the Right state is copied to Left unconditionally and to
    ''' Front/Back only when they exist.
    ''' </summary>
    Private Sub tsmiRightIncludeTargetDotInfo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Right camera include-targetdot-info event handler; either of the right viewers must be showing.
        Me.tsmiLeftIncludeTargetDotInfo.Checked = Me.tsmiRightIncludeTargetDotInfo.Checked
        If Not (Me.tsmiFrontIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiFrontIncludeTargetDotInfo.Checked = Me.tsmiRightIncludeTargetDotInfo.Checked
        End If
        If Not (Me.tsmiBackIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiBackIncludeTargetDotInfo.Checked = Me.tsmiRightIncludeTargetDotInfo.Checked
        End If
    End Sub

    ''' <summary>
    ''' Back is always present when Front is, while Left and Right exist only in All_Four, so only
    ''' those two are checked for Nothing.
    ''' </summary>
    Private Sub tsmiFrontIncludeTargetDotInfo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Front camera include-targetdot-info event handler; either of the front viewers must be showing.
        Me.tsmiBackIncludeTargetDotInfo.Checked = Me.tsmiFrontIncludeTargetDotInfo.Checked
        If Not (Me.tsmiLeftIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiLeftIncludeTargetDotInfo.Checked = Me.tsmiFrontIncludeTargetDotInfo.Checked
        End If
        If Not (Me.tsmiRightIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiRightIncludeTargetDotInfo.Checked = Me.tsmiFrontIncludeTargetDotInfo.Checked
        End If
    End Sub

    ''' <summary>
    ''' Copies the Back state to Front unconditionally and to Left/Right when they exist, leaving
    ''' all the items equal after any click.
    ''' </summary>
    Private Sub tsmiBackIncludeTargetDotInfo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Back camera include-targetdot-info event handler; either of the back viewers must be showing.
        Me.tsmiFrontIncludeTargetDotInfo.Checked = Me.tsmiBackIncludeTargetDotInfo.Checked
        If Not (Me.tsmiLeftIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiLeftIncludeTargetDotInfo.Checked = Me.tsmiBackIncludeTargetDotInfo.Checked
        End If
        If Not (Me.tsmiRightIncludeTargetDotInfo Is Nothing) Then
            Me.tsmiRightIncludeTargetDotInfo.Checked = Me.tsmiBackIncludeTargetDotInfo.Checked
        End If
    End Sub

    ''' <summary>
    ''' The reset restores the window size computed in the constructor. It switches each configured
    ''' viewer back to BestFitShrinkOnly, so images shrink to fit but are never enlarged, and then
    ''' raises CenterMe.
    ''' </summary>
    Private Sub myZoomTool_WindowReset(ByVal sender As Object)

        ' Reset the overall window size to the dimensions defined when first opened
        Me.ClientSize = Me.DefaultDicCamerasWindowSize
        ' Reset the individual viwerports autozoom mode
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Viewport).AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFitShrinkOnly
            CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Viewport).AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFitShrinkOnly
        End If
        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Viewport).AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFitShrinkOnly
            CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Viewport).AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFitShrinkOnly
        End If
        ' Raise the event to ensure the parent AnnotateViewer centers the images
        RaiseEvent CenterMe(Me)

    End Sub

    ''' <summary>
    ''' When the internal license check passes, this does nothing, so live view keeps running.
    ''' Otherwise True covers the viewers with the suspended labels and detaches CAMERA_IMAGE so
    ''' repaints stop, and False removes the labels and reattaches the handler. The continuous grab
    ''' itself is not touched here.
    ''' </summary>
    Public Sub SuspendLiveView(ByVal state As Boolean)
        ' License File
        If (LicenseCheck.VelmeRel_Internal_License() = True) Then
            ' do nothing
        Else
            If state = True Then
                ' The Contains test on the Left label stands for both labels of the pair, so
                ' repeated True calls add neither label twice.
                If Not Me.annvwrLeftCamera Is Nothing AndAlso Not Me.annvwrLeftCamera.Controls.Contains(Me.lblLeftLiveViewSuspended) Then
                    Me.annvwrLeftCamera.Controls.Add(Me.lblLeftLiveViewSuspended)
                    Me.annvwrRightCamera.Controls.Add(Me.lblRightLiveViewSuspended)
                End If
                If Not Me.annvwrFrontCamera Is Nothing AndAlso Not Me.annvwrFrontCamera.Controls.Contains(Me.lblFrontLiveViewSuspended) Then
                    Me.annvwrFrontCamera.Controls.Add(Me.lblFrontLiveViewSuspended)
                    Me.annvwrBackCamera.Controls.Add(Me.lblBackLiveViewSuspended)
                End If
                ' RemoveHandler on a handler that is not attached does nothing, so suspending
                ' twice is harmless.
                RemoveHandler EventMgr.singleton().CAMERA_IMAGE, AddressOf Me.Engine_CAMERA_IMAGE
            Else
                If Not Me.annvwrLeftCamera Is Nothing AndAlso Me.annvwrLeftCamera.Controls.Contains(Me.lblLeftLiveViewSuspended) Then
                    Me.annvwrLeftCamera.Controls.Remove(Me.lblLeftLiveViewSuspended)
                    Me.annvwrRightCamera.Controls.Remove(Me.lblRightLiveViewSuspended)
                End If
                If Not Me.annvwrFrontCamera Is Nothing AndAlso Me.annvwrFrontCamera.Controls.Contains(Me.lblFrontLiveViewSuspended) Then
                    Me.annvwrFrontCamera.Controls.Remove(Me.lblFrontLiveViewSuspended)
                    Me.annvwrBackCamera.Controls.Remove(Me.lblBackLiveViewSuspended)
                End If

                ' Removed first, so an activation without a prior True call does not subscribe twice.
                RemoveHandler EventMgr.singleton().CAMERA_IMAGE, AddressOf Me.Engine_CAMERA_IMAGE
                AddHandler EventMgr.singleton().CAMERA_IMAGE, AddressOf Me.Engine_CAMERA_IMAGE
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both the context-menu Acquire items and F12 reach the same Acquire routine.
    ''' </summary>
    Private Sub tsmiAcquire_Click(ByVal sender As Object, ByVal e As EventArgs)

        Acquire()

    End Sub

    ''' <summary>
    ''' Starts an engine acquisition whose analysis is delivered later through ANALYSIS_END. The
    ''' result is not returned here.
    ''' </summary>
    Public Sub Acquire()

        ' On DFP_3_0 equipment with an initialised module loader, acquisition is refused unless
        ' the loader is at its Load position; an uninitialised loader skips the check.
        If AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.DFP_3_0 AndAlso Globals.Singleton().ModuleLoaderControls.Initialized AndAlso Globals.Singleton().ModuleLoaderControls.LoaderPosition <> ModuleLoaderControls.LoaderPositionValue.Load Then
            MessageBox.Show("Acquisitions cannot be made until the DFP3 module is positioned over the oven.", "Acquisition Setup Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If

        ' When this user option is on, every non-tool MDI window is closed before acquiring.
        If UserConfiguration.Singleton().CloseAllWindowsOnAcquire = True Then
            CloseAllSiblings()
        End If


        ' Setup recipe to acquire the target dot image.
        Dim recipe As New AnalysisRecipe
        ' The single ROI is what Engine_ANALYSIS_END_Handler later looks for: it takes the first
        ' ROI among the OnDemand recipe's descendants, so adding other ROIs here would change
        ' which data is shown.
        Dim roi As New ROI("FullField")
        recipe.Children.Add(roi)

        ' Results are not saved by the recipe processor for this acquisition.
        RecipeProcessor.singleton().SaveResults = False

        ' The recipe is executed by the on-demand processing of the ACQUIRE command
        Dim AkxDICrecipe As New akx_recipe
        ' The recipe goes into the OnDemand slot, which the engine's ACQUIRE command processes.
        ' The result comes back as e.RecipeResult.OnDemand in the analysis event.
        AkxDICrecipe.OnDemand = recipe
        RecipeProcessor.singleton().AkxRecipe = AkxDICrecipe

        ' The image data from the EngineEvent can be used
        RecipeProcessor.singleton().SkipRecipeAnalysis = False

        ' Use the Engine to acquire a new image.  The SetupSystem is used to setup the illumination and exposure.
        ' The SetupSystem equates to: Turn off lights, turn off digital output, set exposure, and turn on lights.
        Try
            ' Any exception from the acquire command is treated as fatal to the session.
            AnalysisEngine.singleton().cmdAcquire()
        Catch ex As Exception
            ' The platform name has its underscores removed for the message. End then terminates
            ' the whole process at once, without running the normal form closing.
            MessageBox.Show(ex.Message & vbLf & vbLf & "Surface Measurement will now close. Power cycle the " & AnalysisEngine.singleton().BasePlatform.ToString.Replace("_", String.Empty) & " before restarting the software.", "Acquisition Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

    End Sub

    ''' <summary>
    ''' Allocates one 24-bit BGR AtalaImage per configured camera in Globals and passes their pixel
    ''' pointers to the driver's continuous grab. The same image objects are then set on this form's
    ''' viewers and on the main window's viewers.
    ''' </summary>
    Private Sub StartLiveView()
        '
        ' Start the live view and targetdot detection
        '

        If Me.Subscribed = False Then
            ' The flag makes the four engine subscriptions happen only once even if StartLiveView
            ' is called again.
            SubscribeToEngineEvents()
            Me.Subscribed = True
        End If

        ' Link the live image data to our viewports
        Dim myCamera As ICameraDriver
        ' This local shadows the myCamera field, but both come from the same DriverMgr call.
        myCamera = DriverMgr.singleton().drv_camera()

        Dim rowStride As Integer
        Dim imagePixelFormat As PixelFormat
        Dim pixelData As New List(Of IntPtr)()

        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            ' The pixel pointers are added to the list in Left, Right, Front, Back order, matching
            ' the index order of the grab list. For Top_Bottom the list holds only images 3 and 4.
            Globals.Singleton().AtalasoftImage1 = New AtalaImage(myCamera.resolution.Width, myCamera.resolution.Height, PixelFormat.Pixel24bppBgr, Color.Transparent)
            Globals.Singleton().AtalasoftImage2 = New AtalaImage(myCamera.resolution.Width, myCamera.resolution.Height, PixelFormat.Pixel24bppBgr, Color.Transparent)
            pixelData.Add(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage1))
            pixelData.Add(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage2))
            ' All images share the camera resolution and format, so the stride and format from the
            ' last pair allocated describe every buffer passed to grabContinuous.
            rowStride = Globals.Singleton().AtalasoftImage1.RowStride
            imagePixelFormat = Globals.Singleton().AtalasoftImage1.PixelFormat
        End If

        If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
            Globals.Singleton().AtalasoftImage3 = New AtalaImage(myCamera.resolution.Width, myCamera.resolution.Height, PixelFormat.Pixel24bppBgr, Color.Transparent)
            Globals.Singleton().AtalasoftImage4 = New AtalaImage(myCamera.resolution.Width, myCamera.resolution.Height, PixelFormat.Pixel24bppBgr, Color.Transparent)
            pixelData.Add(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage3))
            pixelData.Add(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage4))
            rowStride = Globals.Singleton().AtalasoftImage3.RowStride
            imagePixelFormat = Globals.Singleton().AtalasoftImage3.PixelFormat
        End If

        ' Temporary code to handle fact that DH-TQ4R takes longer than expected to properly pick up commands.
        DriverMgr.singleton().drv_camera().DesiredFrameRate = 6

        ' Grab the images, do live processing for the target dot, and push to the user.
        myCamera.grabContinuous(pixelData, rowStride, imagePixelFormat)

        ' Add to MainWindow Annotate Viewers
        If Not Me.annvwrLeftCamera Is Nothing Then
            ' Each image is shared between a viewer here and the matching Globals AnnotateViewer,
            ' so one buffer filled by the driver appears in both places and both redraw from the
            ' same memory.
            CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage1
            CType(Globals.Singleton().AnnotateViewer1, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage1
        End If

        If Not Me.annvwrRightCamera Is Nothing Then
            CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage2
            CType(Globals.Singleton().AnnotateViewer2, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage2
        End If

        If Not Me.annvwrFrontCamera Is Nothing Then
            CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage3
            CType(Globals.Singleton().AnnotateViewer3, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage3
        End If

        If Not Me.annvwrBackCamera Is Nothing Then
            CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage4
            CType(Globals.Singleton().AnnotateViewer4, Atalasoft.Imaging.WinControls.WorkspaceViewer).Image = Globals.Singleton().AtalasoftImage4
        End If

    End Sub
    ''' <summary>
    ''' A click on a viewer gives the form focus, so that the following F12 or menu acquire acts
    ''' from this window.
    ''' </summary>
    Private Sub annvwr_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' We need to put the keyboard focus on this window in case the user presses option 2 instead of option 16.  
        ' This causes the window pressed to be in focus and used for the acquire command.
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub
    ''' <summary>
    ''' With the middle button, the clicked viewer copies the Zoom and ScrollPosition of its partner
    ''' (Left with Right, Front with Back), lining up both views of the pair.
    ''' </summary>
    Private Sub annvwr_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' If the middle mouse button is pressed, the user wants to match the black and white points of the 
        ' left/right viewer display windows and centerpoint of view.
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            If sender Is Me.annvwrLeftCamera Then
                CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom = CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom
                CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition
            ElseIf sender Is Me.annvwrRightCamera Then
                CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom = CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom
                CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition
            ElseIf sender Is Me.annvwrFrontCamera Then
                CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom = CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom
                CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition
            ElseIf sender Is Me.annvwrBackCamera Then
                CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom = CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom
                CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition
            End If
        End If
    End Sub
    ''' <summary>
    ''' F12 in any viewer acquires, matching the shortcut text shown on the Acquire menu items.
    ''' </summary>
    Private Sub annvwr_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If e.KeyCode = Windows.Forms.Keys.F12 Then
            Me.Acquire()
        End If

    End Sub
    ''' <summary>
    ''' Scrolling and ScrollChanged both copy the position across, so the partner follows during a
    ''' drag as well as after it ends. Front/Back use the same scheme.
    ''' </summary>
    Private Sub annvwrLeftCamera_ScrollChanged(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrRightCamera.ScrollPosition = Me.annvwrLeftCamera.ScrollPosition
    End Sub
    Private Sub annvwrLeftCamera_Scrolling(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrRightCamera.ScrollPosition = Me.annvwrLeftCamera.ScrollPosition
    End Sub
    ''' <summary>
    ''' All four ZoomChanged handlers rebuild the single status label, which shows every configured
    ''' viewer's zoom.
    ''' </summary>
    Private Sub annvwrLeftCamera_ZoomChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Us the Zoom tool or mouse scroll wheel at a viewer will fire off this
        Me.UpdateZoomStatusLabel()

    End Sub
    Private Sub annvwrRightCamera_ScrollChanged(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrLeftCamera.ScrollPosition = Me.annvwrRightCamera.ScrollPosition
    End Sub
    Private Sub annvwrRightCamera_Scrolling(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrLeftCamera.ScrollPosition = Me.annvwrRightCamera.ScrollPosition
    End Sub
    Private Sub annvwrRightCamera_ZoomChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.UpdateZoomStatusLabel()

    End Sub
    Private Sub annvwrFrontCamera_ScrollChanged(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrBackCamera.ScrollPosition = Me.annvwrFrontCamera.ScrollPosition
    End Sub
    Private Sub annvwrFrontCamera_Scrolling(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrBackCamera.ScrollPosition = Me.annvwrFrontCamera.ScrollPosition
    End Sub
    Private Sub annvwrFrontCamera_ZoomChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.UpdateZoomStatusLabel()
    End Sub

    Private Sub annvwrBackCamera_ScrollChanged(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrFrontCamera.ScrollPosition = Me.annvwrBackCamera.ScrollPosition
    End Sub
    Private Sub annvwrBackCamera_Scrolling(ByVal sender As Object, ByVal e As Atalasoft.Imaging.WinControls.ScrollEventArgs)
        Me.annvwrFrontCamera.ScrollPosition = Me.annvwrBackCamera.ScrollPosition
    End Sub
    Private Sub annvwrBackCamera_ZoomChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.UpdateZoomStatusLabel()
    End Sub
    ''' <summary>
    ''' Does nothing until the constructor has created tsslZoom, because viewer zoom events can fire
    ''' earlier during setup.
    ''' </summary>
    Private Sub UpdateZoomStatusLabel()
        If Not Me.tsslZoom Is Nothing Then
            Select Case DriverMgr.singleton().drv_camera().DICCameraGroup
                ' Zoom is a scale factor turned into a whole percentage, so a zoom of 1.45 shows
                ' as "145%".
                Case ICameraDriver.DICCameraGroupEnum.Left_Right
                    ' Left and right
                    Me.tsslZoom.Text = "Left Zoom: " & CInt(CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%, Right Zoom: " & CInt(CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%"
                Case ICameraDriver.DICCameraGroupEnum.Top_Bottom
                    ' Front and back
                    Me.tsslZoom.Text = "Front Zoom: " & CInt(CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%, Back Zoom: " & CInt(CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%"
                Case ICameraDriver.DICCameraGroupEnum.All_Four
                    Me.tsslZoom.Text = "Left Zoom: " & CInt(CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%, Right Zoom: " & CInt(CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%, Front Zoom: " & CInt(CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%, Back Zoom: " & CInt(CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Viewport).Zoom * 100.0) & "%"
            End Select
        End If
    End Sub
#End Region

    ''' <summary>
    ''' These handlers are attached once, guarded by Subscribed. CAMERA_IMAGE is the only one that
    ''' SuspendLiveView later detaches and reattaches.
    ''' </summary>
    Private Sub SubscribeToEngineEvents()
        '
        ' Subscribe to events that we expect to see
        '
        AddHandler EventMgr.singleton().ANALYSIS_END, AddressOf Me.Engine_ANALYSIS_END
        AddHandler EventMgr.singleton().ENGINE_STATE_CHANGED, AddressOf Me.Engine_ENGINE_STATE_CHANGED
        AddHandler EventMgr.singleton().CAMERA_IMAGE, AddressOf Me.Engine_CAMERA_IMAGE
        AddHandler EventMgr.singleton().FAILURE, AddressOf Me.Engine_FAILURE
    End Sub

    ''' <summary>
    ''' Results tagged with a profile acquisition index of 0 or more are ignored, and so are results
    ''' that arrive while the form is hidden. Any other result is passed to the handler on the
    ''' form's thread.
    ''' </summary>
    Private Sub Engine_ANALYSIS_END(ByVal e As EventResult)
        ' Don't respond to these events during profile acquisitions
        If e.ProfileAcqIndex > -1 Then
            Exit Sub
        End If

        ' Verify that this form is visible
        If Me.Visible = False Then
            Exit Sub
        End If

        ' Marshall the event handler to our form
        Dim args() As Object = {e}
        ' Invoke runs the handler on the thread that owns the form and blocks the raising thread
        ' until it returns.
        Me.Invoke(New EventMgr.ANALYSIS_END_delegate(AddressOf Me.Engine_ANALYSIS_END_Handler), args)
    End Sub
    ''' <summary>
    ''' Opens a frmDICimages window as a sibling MDI child for each finished acquisition, unless the
    ''' thermal profiler is running.
    ''' </summary>
    Private Sub Engine_ANALYSIS_END_Handler(ByVal e As EventResult)

        If ThermalProfiler.singleton().IsRunning = False Then

            ' The backslash-escaped h, m and s are literal letters, so the time part reads like
            ' 21h05m07s, which keeps colons out of the name.
            Dim filename As String = DateTime.Now.ToString("yyyy-MM-dd HH\hmm\mss\s")
            ' Takes the first ROI found among the OnDemand recipe's descendants, which is the
            ' FullField ROI added in Acquire; without one, a message is shown and no window opens.
            Dim roi = TryCast(e.RecipeResult.OnDemand.Descendants.Where(Function(x) (x.GetType() Is GetType(ROI))).FirstOrDefault, ROI)
            If roi Is Nothing Then
                MessageBox.Show("There is no data to display.")
                Return
            End If
            Dim includeTargetDotInfo As Boolean
            ' In All_Four both conditions hold and the Front item's state wins, but the click
            ' handlers keep all the items equal anyway.
            If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Left_Right Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
                includeTargetDotInfo = Me.tsmiLeftIncludeTargetDotInfo.Checked
            End If
            If DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.Top_Bottom Or DriverMgr.singleton().drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All_Four Then
                includeTargetDotInfo = Me.tsmiFrontIncludeTargetDotInfo.Checked
            End If
            ' The ROI data is cast to akx_phase to reach its per-camera intensity list; any other
            ' data type makes the cast throw.
            Dim intensityData As List(Of Intensity16) = CType(roi.Data, VelmeRel.Algorithms.akx_phase).intensity
            ' The exposure label text travels with the images. The camera group lets frmDICimages
            ' interpret the intensity list in the same order as the grab.
            Dim F As New frmDICimages(filename, Me.tsslCameraIris.Text, intensityData, DriverMgr.singleton().drv_camera().DICCameraGroup, True, includeTargetDotInfo)
            F.MdiParent = Me.MdiParent
            F.Show()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same visibility check and marshalling as the other engine events.
    ''' </summary>
    Private Sub Engine_ENGINE_STATE_CHANGED(ByVal e As EventEngineStateChanged)

        ' Verify that this form is visible
        If Me.Visible = False Then
            Exit Sub
        End If

        ' Marshall the event handler to our form
        Dim args() As Object = {e}
        Me.Invoke(New EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Me.Engine_ENGINE_STATE_CHANGED_Handler), args)
    End Sub
    Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As EventEngineStateChanged)

    End Sub
    ''' <summary>
    ''' Failure messages are shown only while this form is visible; when hidden, the event is
    ''' dropped here.
    ''' </summary>
    Private Sub Engine_FAILURE(ByVal e As EventFailure)

        ' Verify that this form is visible
        If Me.Visible = False Then
            Exit Sub
        End If

        ' Marshall the event handler to our form
        Dim args() As Object = {e}
        Me.Invoke(New EventMgr.FAILURE_delegate(AddressOf Me.Engine_FAILURE_Handler), args)
    End Sub
    Private Sub Engine_FAILURE_Handler(ByVal e As EventFailure)

        MessageBox.Show(e.Msg)

    End Sub

    ''' <summary>
    ''' Each camera frame event is ignored while the form is hidden; otherwise a repaint is
    ''' marshalled onto the form's thread.
    ''' </summary>
    Private Sub Engine_CAMERA_IMAGE(ByVal e As EventCameraImage)
        ' Verify that this form is visible
        If Me.Visible = False Then
            Exit Sub
        End If

        ' Marshall the event handler to our form
        Dim args() As Object = {e}
        Me.Invoke(New EventMgr.CAMERA_IMAGE_delegate(AddressOf Me.Engine_CAMERA_IMAGE_Handler), args)
    End Sub
    ''' <summary>
    ''' The frame data is already in the shared image buffers, so the handler only refreshes the
    ''' configured viewers and leaves the event's contents unused.
    ''' </summary>
    Private Sub Engine_CAMERA_IMAGE_Handler(ByVal e As EventCameraImage)
        If Not Me.annvwrLeftCamera Is Nothing Then
            CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.ImageViewer).Refresh()
            CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.ImageViewer).Refresh()
        End If
        If Not Me.annvwrFrontCamera Is Nothing Then
            CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.ImageViewer).Refresh()
            CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.ImageViewer).Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Clicks on the empty parts of the panel and the status strip also give the form focus, as
    ''' viewer clicks do.
    ''' </summary>
    Private Sub TableLayoutPanel1_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' If the mouse clicks in the whitespace of the tablelayoutpanel, make sure we end up with the focus.
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub

    Private Sub StatusStrip1_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' If the mouse clicks in the whitespace of the statusstrip, make sure we end up with the focus.
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Swallows double-clicks on the title bar so they do not change the window state; every other
    ''' message goes to the base window procedure.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)
        Select Case m.Msg
            Case WM_NCLBUTTONDBLCLK
                ' Only a double-click on the caption is dropped; double-clicks on borders or
                ' buttons still pass through.
                If m.WParam.ToInt32 = HTCAPTION Then Exit Sub
        End Select
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' A maximized window is put back to Normal whenever the form is activated, and the scroll
    ''' positions are then re-centred.
    ''' </summary>
    Private Sub frmCamera_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            If Not Me.annvwrLeftCamera Is Nothing Then
                ' The offset is half the difference between the viewer size and the camera
                ' resolution. For example, a 928-wide viewer and a 640-wide image give 144, while
                ' a viewer smaller than the image gives a negative value.
                CType(Me.annvwrLeftCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = New Point(CInt((Me.annvwrLeftCamera.Width - DriverMgr.singleton().drv_camera().resolution.Width) / 2), CInt((Me.annvwrLeftCamera.Height - DriverMgr.singleton().drv_camera().resolution.Height) / 2))
                CType(Me.annvwrRightCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = New Point(CInt((Me.annvwrRightCamera.Width - DriverMgr.singleton().drv_camera().resolution.Width) / 2), CInt((Me.annvwrRightCamera.Height - DriverMgr.singleton().drv_camera().resolution.Height) / 2))
            End If
            If Not Me.annvwrFrontCamera Is Nothing Then
                CType(Me.annvwrFrontCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = New Point(CInt((Me.annvwrFrontCamera.Width - DriverMgr.singleton().drv_camera().resolution.Width) / 2), CInt((Me.annvwrFrontCamera.Height - DriverMgr.singleton().drv_camera().resolution.Height) / 2))
                CType(Me.annvwrBackCamera, Atalasoft.Imaging.WinControls.Scrollport).ScrollPosition = New Point(CInt((Me.annvwrBackCamera.Width - DriverMgr.singleton().drv_camera().resolution.Width) / 2), CInt((Me.annvwrBackCamera.Height - DriverMgr.singleton().drv_camera().resolution.Height) / 2))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes every MDI sibling except tool windows. It requires MdiParent to be set, since the
    ''' loop reads its MdiChildren.
    ''' </summary>
    Private Sub CloseAllSiblings()
        Dim sibling As Form
        ' Tool-window border styles are skipped, so any window with one of those styles stays open
        ' along with this one.
        For Each sibling In Me.MdiParent.MdiChildren
            Select Case sibling.FormBorderStyle
                Case Windows.Forms.FormBorderStyle.FixedToolWindow, Windows.Forms.FormBorderStyle.SizableToolWindow
                    ' Ignore tool windows such as this one.
                Case Else
                    sibling.Close()
            End Select

        Next
    End Sub

    ''' <summary>
    ''' The click is only reported through the event; the listener decides how to show the camera
    ''' control window.
    ''' </summary>
    Private Sub tsslCameraIris_Click(sender As Object, e As EventArgs)
        RaiseEvent ShowCameraControlWindow(Me)
    End Sub

    ''' <summary>
    ''' The same acquisition path as the context menu items and F12.
    ''' </summary>
    Private Sub AcquireToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AcquireToolStripMenuItem.Click
        Acquire()
    End Sub

    ''' <summary>
    ''' The close is cancelled only when the MDI parent itself is closing; a direct close of this
    ''' form still goes ahead.
    ''' </summary>
    Private Sub frmDICcameras_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.MdiFormClosing Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Detaches whichever viewers exist from the layout panel. The null checks cover the two-camera
    ''' groups, where one pair was never created.
    ''' </summary>
    Public Sub ReleaseResources()
        If Not Me.annvwrLeftCamera Is Nothing Then Me.TableLayoutPanel1.Controls.Remove(Me.annvwrLeftCamera)
        If Not Me.annvwrRightCamera Is Nothing Then Me.TableLayoutPanel1.Controls.Remove(Me.annvwrRightCamera)
        If Not Me.annvwrFrontCamera Is Nothing Then Me.TableLayoutPanel1.Controls.Remove(Me.annvwrFrontCamera)
        If Not Me.annvwrBackCamera Is Nothing Then Me.TableLayoutPanel1.Controls.Remove(Me.annvwrBackCamera)
    End Sub
End Class
