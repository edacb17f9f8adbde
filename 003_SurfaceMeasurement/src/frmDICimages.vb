' Shows the two or four camera images of one capture in a form. The layout is chosen by the
' driver's current DIC camera group: Left/Right in a row, Front/Back in a column, or all four in a
' cross. The constructor turns each Intensity16 into a bitmap and shows it in an AnnotateViewer
' whose context menu offers saving and zooming. It also sizes the window from the primary monitor
' and writes intensity ranges, and optional dot statistics, into the status strip. Each viewer's
' ZoomTool2 reports zooms that are copied onto the partner viewer, so a pair stays at the same
' zoom. Saving goes through SaveImagesDialog and SaveImages, and a trailing "*" in the title marks
' images not yet saved.
Imports System.IO
Imports Atalasoft.Imaging.WinControls

Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers.ICameraDriver
Imports VelmeRel.Utility

Public Class frmDICimages

    ''' <summary>
    ''' Only the viewers of the driver's current group are created; the others stay Nothing, and
    ''' later code checks for that.
    ''' </summary>
    Private annvwrLeft As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrRight As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrFront As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrBack As Atalasoft.Annotate.UI.AnnotateViewer
    Private annvwrDummy As Atalasoft.Annotate.UI.AnnotateViewer
    Private TableLayoutPanel1 As TableLayoutPanel
    Private ctxmnuLeftAnnotateViewer As ContextMenuStrip
    Private ctxmnuRightAnnotateViewer As ContextMenuStrip
    Private ctxmnuFrontAnnotateViewer As ContextMenuStrip
    Private ctxmnuBackAnnotateViewer As ContextMenuStrip
    Private tsmiLeftSaveImages As ToolStripMenuItem
    Private tsmiRightSaveImages As ToolStripMenuItem
    Private tsmiFrontSaveImages As ToolStripMenuItem
    Private tsmiBackSaveImages As ToolStripMenuItem
    Private tsslInfo As ToolStripStatusLabel
    ''' <summary>
    ''' This is the client size computed in the constructor from the image size and the primary
    ''' monitor size.
    ''' </summary>
    Private DefaultDicCamerasWindowSize As Size
    Private StatusStrip1 As StatusStrip

    ''' <summary>
    ''' Images must hold Left and Right at indices 0 and 1, or Front and Back at 0 and 1, or, in All
    ''' mode, Left, Right, Front and Back at 0 to 3. Images(0) alone supplies the size used for the
    ''' window calculation. ShrinkToFit sets the initial autozoom, and IrisInfo, when not empty,
    ''' leads the status text.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal IrisInfo As String, ByVal Images As List(Of Intensity16), ByVal CameraGrouping As DICCameraGroupEnum, ByVal ShrinkToFit As Boolean, ByVal DisplayTargetImageInfo As Boolean)

        InitializeComponent()

        StatusStrip1 = New StatusStrip()
        AddHandler StatusStrip1.Click, AddressOf StatusStrip1_Click
        StatusStrip1.Items.AddRange(New ToolStripItem() {Me.tsslTimeStamp})
        StatusStrip1.Location = New System.Drawing.Point(0, 500)
        StatusStrip1.Size = New System.Drawing.Size(1311, 22)
        StatusStrip1.Text = "StatusStrip1"

        Dim ImageSize As Size = Images.Item(0).size

        Dim MonitorFraction As Single
        Dim ImageViewerSize As Size

        Dim LeftRightIntensityText As String = Nothing
        Dim FrontBackIntensityText As String = Nothing
        Dim LeftRightTargetImageInfoText As String = Nothing
        Dim FrontBackTargetImageInfoText As String = Nothing

        ' The group is read from the driver singleton at each decision, so every step here assumes
        ' that value stays the same during construction.
        If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.LeftRight Or _
           DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.All Then

            annvwrLeft = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler annvwrLeft.Click, AddressOf annvwr_Click
            annvwrLeft.BackColor = Color.Chartreuse
            annvwrLeft.Dock = DockStyle.Fill

            annvwrRight = New Atalasoft.Annotate.UI.AnnotateViewer()
            AddHandler annvwrRight.Click, AddressOf annvwr_Click
            annvwrRight.BackColor = Color.Chartreuse
            annvwrRight.Dock = DockStyle.Fill

            ' The bitmaps are kept in fields because SaveImages writes these objects, not the
            ' viewer images.
            mLeftImage = Images(0).make_bitmap()
            mRightImage = Images(1).make_bitmap()
            annvwrLeft.Image = Atalasoft.Imaging.AtalaImage.FromBitmap(mLeftImage)
            annvwrRight.Image = Atalasoft.Imaging.AtalaImage.FromBitmap(mRightImage)

            ctxmnuLeftAnnotateViewer = New ContextMenuStrip()
            tsmiLeftSaveImages = New ToolStripMenuItem("Save Images...", Nothing, AddressOf SaveImagesContextMenuItem_Click)
            tsmiLeftSaveImages.Font = New Font(tsmiLeftSaveImages.Font, FontStyle.Bold)
            ctxmnuLeftAnnotateViewer.Items.Add(tsmiLeftSaveImages)
            annvwrLeft.ContextMenuStrip = ctxmnuLeftAnnotateViewer

            ctxmnuRightAnnotateViewer = New ContextMenuStrip()
            tsmiRightSaveImages = New ToolStripMenuItem("Save Images...", Nothing, AddressOf SaveImagesContextMenuItem_Click)
            tsmiRightSaveImages.Font = New Font(tsmiRightSaveImages.Font, FontStyle.Bold)
            annvwrRight.ContextMenuStrip = ctxmnuRightAnnotateViewer
            ctxmnuRightAnnotateViewer.Items.Add(tsmiRightSaveImages)

            ' Each range is max − min followed by the max and the min; for example, max 4000 and
            ' min 120 give "3880 (4000 - 120)".
            LeftRightIntensityText = "Left Intensity Range: " & CType(Images.Item(0).max() - Images.Item(0).min(), UInt32) & " (" & CType(Images.Item(0).max(), UInt32) & " - " & CType(Images.Item(0).min(), UInt32) & "), " & _
                                     "Right Intensity Range: " & CType(Images.Item(1).max() - Images.Item(1).min(), UInt32) & " (" & CType(Images.Item(1).max(), UInt32) & " - " & CType(Images.Item(1).min(), UInt32) & ")"

            ' Dot statistics need a blob search on each image, so they are only computed when
            ' requested. The average size is appended only when at least one dot was found.
            If DisplayTargetImageInfo Then
                Dim LeftImageInfo As TargetImageInfo = GetTargetImageInfo(Images.Item(0))
                Dim RightImageInfo As TargetImageInfo = GetTargetImageInfo(Images.Item(1))

                LeftRightTargetImageInfoText = "Left Dot Count: " & LeftImageInfo.DotCount
                If LeftImageInfo.DotCount > 0 Then
                    LeftRightTargetImageInfoText &= " (Avg Size " & LeftImageInfo.AverageDotSize.Width.ToString("F1") & " x " & LeftImageInfo.AverageDotSize.Height.ToString("F1") & ")"
                End If
                LeftRightTargetImageInfoText &= ", Right Dot Count: " & RightImageInfo.DotCount
                If RightImageInfo.DotCount > 0 Then
                    LeftRightTargetImageInfoText &= " (Avg Size " & RightImageInfo.AverageDotSize.Width.ToString("F1") & " x " & RightImageInfo.AverageDotSize.Height.ToString("F1") & ")"
                End If
            End If

        End If

        If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.FrontBack Or _
           DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.All Then

            annvwrFront = New Atalasoft.Annotate.UI.AnnotateViewer()
            annvwrFront.Centered = True
            AddHandler annvwrFront.Click, AddressOf annvwr_Click
            annvwrFront.BackColor = Color.Chartreuse
            annvwrFront.Dock = DockStyle.Fill

            annvwrBack = New Atalasoft.Annotate.UI.AnnotateViewer()
            annvwrBack.Centered = True
            AddHandler annvwrBack.Click, AddressOf annvwr_Click
            annvwrBack.BackColor = Color.Chartreuse
            annvwrBack.Dock = DockStyle.Fill

            'Left/Right Images are index 0 and 1. Front/Back Images are index 2 and 3
            Dim FrontOffset As Integer = 0
            If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.All Then
                FrontOffset = 2
            End If
            mFrontImage = Images(0 + FrontOffset).make_bitmap()
            mBackImage = Images(1 + FrontOffset).make_bitmap()
            annvwrFront.Image = Atalasoft.Imaging.AtalaImage.FromBitmap(mFrontImage)
            annvwrBack.Image = Atalasoft.Imaging.AtalaImage.FromBitmap(mBackImage)

            ctxmnuFrontAnnotateViewer = New ContextMenuStrip()
            tsmiFrontSaveImages = New ToolStripMenuItem("Save Images...", Nothing, AddressOf SaveImagesContextMenuItem_Click)
            tsmiFrontSaveImages.Font = New Font(tsmiFrontSaveImages.Font, FontStyle.Bold)
            ctxmnuFrontAnnotateViewer.Items.Add(tsmiFrontSaveImages)
            annvwrFront.ContextMenuStrip = ctxmnuFrontAnnotateViewer

            ctxmnuBackAnnotateViewer = New ContextMenuStrip()
            tsmiBackSaveImages = New ToolStripMenuItem("Save Images...", Nothing, AddressOf SaveImagesContextMenuItem_Click)
            tsmiBackSaveImages.Font = New Font(tsmiBackSaveImages.Font, FontStyle.Bold)
            ctxmnuBackAnnotateViewer.Items.Add(tsmiBackSaveImages)
            annvwrBack.ContextMenuStrip = ctxmnuBackAnnotateViewer

            FrontBackIntensityText = "Front Intensity Range: " & CType(Images.Item(0 + FrontOffset).max() - Images.Item(0 + FrontOffset).min(), UInt32) & " (" & CType(Images.Item(0 + FrontOffset).max(), UInt32) & " - " & CType(Images.Item(0 + FrontOffset).min(), UInt32) & "), " & _
                                     "Back Intensity Range: " & CType(Images.Item(1 + FrontOffset).max() - Images.Item(1 + FrontOffset).min(), UInt32) & " (" & CType(Images.Item(1 + FrontOffset).max(), UInt32) & " - " & CType(Images.Item(1 + FrontOffset).min(), UInt32) & ")"

            If DisplayTargetImageInfo Then
                Dim FrontImageInfo As TargetImageInfo = GetTargetImageInfo(Images.Item(0 + FrontOffset))
                Dim BackImageInfo As TargetImageInfo = GetTargetImageInfo(Images.Item(1 + FrontOffset))

                FrontBackTargetImageInfoText = "Front Dot Count: " & FrontImageInfo.DotCount
                If FrontImageInfo.DotCount > 0 Then
                    FrontBackTargetImageInfoText &= " (Avg Size " & FrontImageInfo.AverageDotSize.Width.ToString("F1") & " x " & FrontImageInfo.AverageDotSize.Height.ToString("F1") & ")"
                End If
                FrontBackTargetImageInfoText &= ", Back Dot Count: " & BackImageInfo.DotCount
                If BackImageInfo.DotCount > 0 Then
                    FrontBackTargetImageInfoText &= " (Avg Size " & BackImageInfo.AverageDotSize.Width.ToString("F1") & " x " & BackImageInfo.AverageDotSize.Height.ToString("F1") & ")"
                End If
            End If

        End If

        Dim rectValue As String = Nothing
        Select Case DriverMgr.singleton.drv_camera.DICCameraGroup
            Case DICCameraGroupEnum.LeftRight
                rectValue = LeftRightIntensityText

            Case DICCameraGroupEnum.FrontBack
                rectValue = FrontBackIntensityText

            Case DICCameraGroupEnum.All
                ' In All mode the Left/Right and Front/Back texts are joined with ", ".
                rectValue = LeftRightIntensityText & ", " & FrontBackIntensityText

        End Select

        Dim TargetImageInfoText As String = Nothing
        If DisplayTargetImageInfo Then
            Select Case DriverMgr.singleton.drv_camera.DICCameraGroup
                Case DICCameraGroupEnum.LeftRight
                    TargetImageInfoText = LeftRightTargetImageInfoText

                Case DICCameraGroupEnum.FrontBack
                    TargetImageInfoText = FrontBackTargetImageInfoText

                Case DICCameraGroupEnum.All
                    TargetImageInfoText = LeftRightTargetImageInfoText & ", " & FrontBackTargetImageInfoText

            End Select
        End If


        If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.LeftRight Or _
           DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.FrontBack Then
            'Add dummy viewer to the table layout panel to fix the row background color between the double size left/right or standard size front/back images
            annvwrDummy = New Atalasoft.Annotate.UI.AnnotateViewer()
            annvwrDummy.BackColor = System.Drawing.SystemColors.Control
            annvwrDummy.Dock = DockStyle.Fill
            annvwrDummy.ForeColor = System.Drawing.Color.Black
        End If

        TableLayoutPanel1 = New TableLayoutPanel()
        AddHandler TableLayoutPanel1.Click, AddressOf TableLayoutPanel1_Click

        Select Case DriverMgr.singleton.drv_camera.DICCameraGroup
            Case DICCameraGroupEnum.LeftRight

                ' Three columns are used, with the middle one fixed at zero width for the dummy
                ' viewer.
                TableLayoutPanel1.ColumnCount = 3
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0.0F)) '<-- make it any size you want
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.Controls.Add(annvwrRight, 0, 0)
                TableLayoutPanel1.Controls.Add(annvwrDummy, 0, 0)
                TableLayoutPanel1.Controls.Add(annvwrLeft, 0, 0)
                TableLayoutPanel1.RowCount = 1
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F)) '<-- make it any size you want from 0.0F to 100.0F

                ' The scale makes the two images together fill half the primary monitor's width,
                ' rounded down to a whole percent. For example, a 1920-wide monitor and 1280-wide
                ' images give 960 / 2560 = 0.375, floored to 0.37.
                MonitorFraction = SystemInformation.PrimaryMonitorSize.Width / 2 / (ImageSize.Width * 2)
                MonitorFraction = Math.Floor(MonitorFraction * 100) / 100

                ImageViewerSize = New Size(ImageSize.Width * MonitorFraction, _
                                           ImageSize.Height * MonitorFraction)

                ' The window is two viewers wide, plus the status strip height. For example,
                ' 1280×1024 images at 0.37 give 474×379 viewers and a client area 948 wide.
                DefaultDicCamerasWindowSize = New Size(ImageViewerSize.Width * 2, _
                                                       ImageViewerSize.Height + StatusStrip1.Height)

            Case DICCameraGroupEnum.FrontBack

                TableLayoutPanel1.ColumnCount = 1
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.RowCount = 3
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 0.0F)) '<-- make it any size you want
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F)) '<-- make it any size you want from 0.0F to 100.0F

                TableLayoutPanel1.Controls.Add(annvwrFront, 0, 0)
                TableLayoutPanel1.Controls.Add(annvwrDummy, 0, 0)
                TableLayoutPanel1.Controls.Add(annvwrBack, 0, 0)

                ' The same rule is applied vertically: the two stacked images fill half the
                ' monitor height.
                MonitorFraction = SystemInformation.PrimaryMonitorSize.Height / 2 / (ImageSize.Height * 2)
                MonitorFraction = Math.Floor(MonitorFraction * 100) / 100

                ImageViewerSize = New Size(ImageSize.Width * MonitorFraction, _
                                           ImageSize.Height * MonitorFraction)

                DefaultDicCamerasWindowSize = New Size(ImageViewerSize.Width, _
                                                       ImageViewerSize.Height * 2 + StatusStrip1.Height)

            Case DICCameraGroupEnum.All

                TableLayoutPanel1.ColumnCount = 3
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.4F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.RowCount = 3
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.4F)) '<-- make it any size you want from 0.0F to 100.0F
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3F)) '<-- make it any size you want from 0.0F to 100.0F

                ' A cross in a 3×3 grid: Back at top centre, Left and Right in the middle row,
                ' Front at bottom centre. The corner cells and the centre stay empty.
                TableLayoutPanel1.Controls.Add(annvwrBack, 1, 0)
                TableLayoutPanel1.Controls.Add(annvwrLeft, 0, 1)
                TableLayoutPanel1.Controls.Add(annvwrRight, 2, 1)
                TableLayoutPanel1.Controls.Add(annvwrFront, 1, 2)

                ' Three image heights fill half the monitor height. For example, a 1080-high
                ' monitor and 1024-high images give 540 / 3072 ≈ 0.176, floored to 0.17.
                MonitorFraction = SystemInformation.PrimaryMonitorSize.Height / 2 / (ImageSize.Height * 3)
                MonitorFraction = Math.Floor(MonitorFraction * 100) / 100

                ImageViewerSize = New Size(ImageSize.Width * MonitorFraction, _
                                           ImageSize.Height * MonitorFraction)

                DefaultDicCamerasWindowSize = New Size(ImageViewerSize.Width * 3 - 1, _
                                                       ImageViewerSize.Height * 3 + StatusStrip1.Height)

        End Select

        TableLayoutPanel1.Dock = DockStyle.Fill
        Me.Controls.Add(TableLayoutPanel1)

        Me.Controls.Add(StatusStrip1)

        ' The client size is applied after the panel and the status strip are added, so the window
        ' opens at the computed default.
        Me.ClientSize = DefaultDicCamerasWindowSize

        If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.LeftRight Or _
           DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.All Then

            ' The zoom tools are created after the panel is on the form, because ZoomTool2.Viewer
            ' hooks the form it finds from the viewer. Each tool's Zoom item is appended after
            ' Save Images in the same context menu.
            mLeftZoomTool = New ZoomTool2()
            mLeftZoomTool.Viewer = annvwrLeft
            AddHandler mLeftZoomTool.ViewerZoomed, AddressOf mLeftZoomTool_ViewerZoomed

            mRightZoomTool = New ZoomTool2()
            mRightZoomTool.Viewer = annvwrRight
            AddHandler mRightZoomTool.ViewerZoomed, AddressOf mRightZoomTool_ViewerZoomed
            ctxmnuLeftAnnotateViewer.Items.Add(mLeftZoomTool.ContextMenuStripItem)
            ctxmnuRightAnnotateViewer.Items.Add(mRightZoomTool.ContextMenuStripItem)

        End If

        If DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.FrontBack Or _
           DriverMgr.singleton.drv_camera.DICCameraGroup = DICCameraGroupEnum.All Then
            mFrontZoomTool = New ZoomTool2()
            mFrontZoomTool.Viewer = annvwrFront
            AddHandler mFrontZoomTool.ViewerZoomed, AddressOf mFrontZoomTool_ViewerZoomed

            mBackZoomTool = New ZoomTool2()
            mBackZoomTool.Viewer = annvwrBack
            AddHandler mBackZoomTool.ViewerZoomed, AddressOf mBackZoomTool_ViewerZoomed
            ctxmnuFrontAnnotateViewer.Items.Add(mFrontZoomTool.ContextMenuStripItem)
            ctxmnuBackAnnotateViewer.Items.Add(mBackZoomTool.ContextMenuStripItem)

        End If

        ' The icon is loaded from a resource embedded in this form's assembly, looked up relative
        ' to the form's type.
        Icon = New System.Drawing.Icon(Me.GetType, "Digital Image Correlation.ico")

        mName = Name

        ShrinkToFitContextMenuItem = New ToolStripMenuItem("Shrink To Fit", Nothing, AddressOf ShrinkToFitContextMenuItem_Click)
        ' CheckOnClick flips Checked before the click handler runs, so the handler reads the new
        ' state.
        ShrinkToFitContextMenuItem.CheckOnClick = True
        ShrinkToFitContextMenuItem.Checked = ShrinkToFit

        tsslInfo = New ToolStripStatusLabel()
        StatusStrip1.Items.Add(tsslInfo)
        ' The status text is IrisInfo, then the intensity ranges, then the dot statistics when
        ' requested, joined with ", ".
        Dim info As String = Nothing
        If Not String.IsNullOrEmpty(IrisInfo) Then
            info = IrisInfo & ", "
        End If
        info &= rectValue
        If DisplayTargetImageInfo Then
            info &= ", " & TargetImageInfoText
        End If
        tsslInfo.Text = info

        StatusStrip1.ShowItemToolTips = True

        ' The trailing "*" marks unsaved images. Saving removes it, and the save dialog uses the
        ' title without it as the default base filename.
        Text = mName & "*"

        ' Reading Handle forces the window handle to be created now; the returned value is
        ' discarded.
        Me.Handle.ToInt32()

        If ShrinkToFit Then
            ShrinkToFitEnabled(True)
        End If

    End Sub

    Private Sub annvwr_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub

    Private mName As String
    Private mLeftImage As Image
    Private mRightImage As Image
    Private mFrontImage As Image
    Private mBackImage As Image

    Private mLeftZoomTool As ZoomTool2
    Private mRightZoomTool As ZoomTool2
    Private mFrontZoomTool As ZoomTool2
    Private mBackZoomTool As ZoomTool2

    ''' <summary>
    ''' The dialog is filled in with the group, the title without "*" and the last saved folder. On
    ''' OK the files are written and the "*" is dropped. The dialog is disposed whether the user
    ''' saves or cancels.
    ''' </summary>
    Private Sub SaveImagesContextMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveImagePairToolStripMenuItem.Click
        Dim dlgSaveImages = New SaveImagesDialog()

        dlgSaveImages.CameraGrouping = DriverMgr.singleton.drv_camera.DICCameraGroup
        dlgSaveImages.BaseFilename = Me.Text.Replace("*", String.Empty)
        dlgSaveImages.DestinationFolder = UserConfiguration.Singleton.SaveImagePath

        If dlgSaveImages.ShowDialog() = Windows.Forms.DialogResult.OK Then
            'Save away different location in config file for future default location opens
            UserConfiguration.Singleton.SaveImagePath = (dlgSaveImages.DestinationFolder)
            SaveImages(dlgSaveImages.BaseFilename, dlgSaveImages.DestinationFolder)
            Me.Text = Me.Text.Replace("*", String.Empty)
        End If
        dlgSaveImages.Dispose()
    End Sub

    ''' <summary>
    ''' Every check runs before any file is written: IsValidFilename (which throws on failure), a
    ''' non-blank name, and an existing folder. Each pair is written as TIFF; base "Run1" gives
    ''' LeftRight_Run1_0.tif and LeftRight_Run1_1.tif, and in All mode also FrontBack_Run1_0.tif and
    ''' FrontBack_Run1_1.tif.
    ''' </summary>
    Public Sub SaveImages(ByVal BaseFilename As String, ByVal DestinationFolder As String)
        BaseFilename.IsValidFilename()

        If String.IsNullOrWhiteSpace(BaseFilename) Then
            Throw New Exception("BaseFilename cannot be null.")
        End If

        If Not Directory.Exists(DestinationFolder) Then
            Throw New Exception("The DestinationFolder '" & DestinationFolder & "' does not exist.")
        End If

        ' Only one image of each pair is tested, because the constructor always creates left and
        ' right together, and front and back together.
        If mLeftImage IsNot Nothing Then
            mLeftImage.Save(System.IO.Path.Combine(DestinationFolder, "LeftRight_" & BaseFilename & "_0.tif"), Imaging.ImageFormat.Tiff)
            mRightImage.Save(System.IO.Path.Combine(DestinationFolder, "LeftRight_" & BaseFilename & "_1.tif"), Imaging.ImageFormat.Tiff)
        End If
        If mFrontImage IsNot Nothing Then
            mFrontImage.Save(System.IO.Path.Combine(DestinationFolder, "FrontBack_" & BaseFilename & "_0.tif"), Imaging.ImageFormat.Tiff)
            mBackImage.Save(System.IO.Path.Combine(DestinationFolder, "FrontBack_" & BaseFilename & "_1.tif"), Imaging.ImageFormat.Tiff)
        End If
    End Sub

    Private ShrinkToFitContextMenuItem As ToolStripMenuItem

    Private Sub ShrinkToFitContextMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ShrinkToFitEnabled(ShrinkToFitContextMenuItem.Checked)
    End Sub

    ''' <summary>
    ''' Holds the blob count and the mean bounding-box size; the size stays empty when no dots were
    ''' found.
    ''' </summary>
    Private Class TargetImageInfo
        Public Property AverageDotSize As SizeF
        Public Property DotCount As Integer
    End Class

    Private Function GetTargetImageInfo(ByVal Intensity As Intensity16) As TargetImageInfo
        If Intensity Is Nothing Then
            Throw New Exception("Intensity cannot be null.")
        End If

        ' 2 ^ ValidBits − 1 is the largest value those bits can hold; for example, 12 valid bits
        ' give 4095, and the first argument is then 4095 × 0.33 ≈ 1351. The fourth argument is
        ' cols / 32 in both dimensions, so 1280 columns give 40 × 40.
        Dim BlobThreshold As Integer = (2 ^ CType(Intensity, Matrix16).ValidBits) - 1
        Dim DetectionSettings = New BlobDetectionSettings(BlobThreshold * 0.33, BlobThreshold, New Size(37, 37), New Size(CType(Intensity, Matrix16).cols / 32, CType(Intensity, Matrix16).cols / 32), 0)

        Dim BlobList = CType(Intensity, Matrix16).find_blobs(DetectionSettings)

        Dim ReturnTargetImageInfo = New TargetImageInfo()
        ReturnTargetImageInfo.DotCount = BlobList.Blobs.Count
        ' The averages are only taken when there are blobs, because Average on an empty sequence
        ' throws.
        If ReturnTargetImageInfo.DotCount > 0 Then
            ReturnTargetImageInfo.AverageDotSize = New SizeF(BlobList.Blobs.Select(Function(x) x.Boundaries.Width).Average(), _
                                                             BlobList.Blobs.Select(Function(x) x.Boundaries.Height).Average())
        End If
        Return ReturnTargetImageInfo

    End Function

    ''' <summary>
    ''' Works on each pair separately and skips a pair whose viewers were not created. On sets
    ''' BestFitShrinkOnly autozoom. Off sets manual zoom at 100% and a scroll position that centres
    ''' the image; for example, a 600-wide viewer and a 1280-wide image give (600 − 1280) / 2 =
    ''' −340.
    ''' </summary>
    Private Sub ShrinkToFitEnabled(ByVal Value As Boolean)

        If annvwrLeft IsNot Nothing AndAlso annvwrRight IsNot Nothing Then

            If Value Then
                annvwrLeft.AutoZoom = AutoZoomMode.BestFitShrinkOnly
                annvwrRight.AutoZoom = AutoZoomMode.BestFitShrinkOnly
            Else
                annvwrLeft.AutoZoom = AutoZoomMode.None
                annvwrRight.AutoZoom = AutoZoomMode.None
                annvwrLeft.Zoom = 1.0
                annvwrRight.Zoom = 1.0
                annvwrLeft.ScrollPosition = New Point((annvwrLeft.Width - annvwrLeft.Image.Width) / 2, (annvwrLeft.Height - annvwrLeft.Image.Height) / 2)
                ' The partner copies the first viewer's scroll position instead of computing its
                ' own, so both viewers show the same region.
                annvwrRight.ScrollPosition = annvwrLeft.ScrollPosition
            End If

            annvwrLeft.Refresh()
            annvwrRight.Refresh()
        End If

        If annvwrFront IsNot Nothing AndAlso annvwrBack IsNot Nothing Then

            If Value Then
                annvwrFront.AutoZoom = AutoZoomMode.BestFitShrinkOnly
                annvwrBack.AutoZoom = AutoZoomMode.BestFitShrinkOnly
            Else
                annvwrFront.AutoZoom = AutoZoomMode.None
                annvwrBack.AutoZoom = AutoZoomMode.None
                annvwrFront.Zoom = 1.0
                annvwrBack.Zoom = 1.0
                annvwrFront.ScrollPosition = New Point((annvwrFront.Width - annvwrFront.Image.Width) / 2, (annvwrFront.Height - annvwrFront.Image.Height) / 2)
                annvwrBack.ScrollPosition = annvwrFront.ScrollPosition
            End If

            annvwrFront.Refresh()
            annvwrBack.Refresh()
        End If

    End Sub

    Private Sub TableLayoutPanel1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub

    Private Sub StatusStrip1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.Focused = False Then
            Me.Focus()
        End If
    End Sub

    Private Sub CloseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseToolStripMenuItem.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' These four handlers copy a zoom onto the partner viewer. ZoomTool2 sends (-1, -1) when it
    ''' zooms without a cursor point, and that position is not copied (scrolled positions are
    ''' negative).
    ''' </summary>
    Private Sub mLeftZoomTool_ViewerZoomed(ByVal sender As Object, ByVal Zoom As Single, ByVal ScrollPosition As Point)
        ' Zoom is set on the partner viewer directly rather than through its ZoomTool2. That
        ' raises no further ViewerZoomed, so the pair cannot echo the zoom back and forth.
        annvwrRight.Zoom = Zoom
        If ScrollPosition <> New Point(-1, -1) Then
            annvwrRight.ScrollPosition = ScrollPosition
        End If
    End Sub

    Private Sub mRightZoomTool_ViewerZoomed(ByVal sender As Object, ByVal Zoom As Single, ByVal ScrollPosition As Point)
        annvwrLeft.Zoom = Zoom
        If ScrollPosition <> New Point(-1, -1) Then
            annvwrLeft.ScrollPosition = ScrollPosition
        End If
    End Sub

    Private Sub mFrontZoomTool_ViewerZoomed(ByVal sender As Object, ByVal Zoom As Single, ByVal ScrollPosition As Point)
        annvwrBack.Zoom = Zoom
        If ScrollPosition <> New Point(-1, -1) Then
            annvwrBack.ScrollPosition = ScrollPosition
        End If
    End Sub

    Private Sub mBackZoomTool_ViewerZoomed(ByVal sender As Object, ByVal Zoom As Single, ByVal ScrollPosition As Point)
        annvwrFront.Zoom = Zoom
        If ScrollPosition <> New Point(-1, -1) Then
            annvwrFront.ScrollPosition = ScrollPosition
        End If
    End Sub

    ''' <summary>
    ''' Each viewer and zoom tool is checked for Nothing because only those of the current group
    ''' were created. StatusStrip1 and TableLayoutPanel1 always exist.
    ''' </summary>
    Private Sub frmDICimages_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed

        RemoveHandler StatusStrip1.Click, AddressOf StatusStrip1_Click

        If annvwrLeft IsNot Nothing Then
            RemoveHandler annvwrLeft.Click, AddressOf annvwr_Click
        End If
        If annvwrRight IsNot Nothing Then
            RemoveHandler annvwrRight.Click, AddressOf annvwr_Click
        End If
        If annvwrFront IsNot Nothing Then
            RemoveHandler annvwrFront.Click, AddressOf annvwr_Click
        End If
        If annvwrBack IsNot Nothing Then
            RemoveHandler annvwrBack.Click, AddressOf annvwr_Click
        End If

        RemoveHandler TableLayoutPanel1.Click, AddressOf TableLayoutPanel1_Click

        If mLeftZoomTool IsNot Nothing Then
            RemoveHandler mLeftZoomTool.ViewerZoomed, AddressOf mLeftZoomTool_ViewerZoomed
        End If
        If mRightZoomTool IsNot Nothing Then
            RemoveHandler mRightZoomTool.ViewerZoomed, AddressOf mRightZoomTool_ViewerZoomed
        End If
        If mFrontZoomTool IsNot Nothing Then
            RemoveHandler mFrontZoomTool.ViewerZoomed, AddressOf mFrontZoomTool_ViewerZoomed
        End If
        If mBackZoomTool IsNot Nothing Then
            RemoveHandler mBackZoomTool.ViewerZoomed, AddressOf mBackZoomTool_ViewerZoomed
        End If

    End Sub

End Class
