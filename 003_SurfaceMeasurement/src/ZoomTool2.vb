' Adds mouse-wheel, Ctrl+key and context-menu zooming to one AnnotateViewer, keeping the zoom
' between a floor, mFitZoom, and a ceiling, mMaxZoom (20). Setting Viewer hooks the viewer's wheel
' and key events and the resize events of the form that holds the viewer. TopMostWindow can later
' move those resize hooks to another form, and can only be set after Viewer. Every zoom request
' ends in ZoomViewer, which clamps the level, applies it and raises ViewerZoomed so the owner can
' mirror the zoom on a partner viewer. While Fit To Window is checked, window resizes recompute
' the best-fit zoom and store it as the new floor.
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging.WinControls


Partial Public Class frmDICimages

    Public Class ZoomTool2
        Implements IDisposable

        Public Event MenuOpening(ByVal sender As Object)
        Public Event WindowReset(ByVal sender As Object)
        ''' <summary>
        ''' Zoom is the new level. ScrollBarLocation is the viewer's scroll position after zooming,
        ''' or (-1, -1) when the zoom was not anchored at a cursor point.
        ''' </summary>
        Public Event ViewerZoomed(ByVal sender As Object, ByVal Zoom As Single, ByVal ScrollBarLocation As Point)

#Region "Primary Members"

        Private mdotAnnotateViewer As AnnotateViewer
        Public Property Viewer() As AnnotateViewer
            Get
                Return mdotAnnotateViewer
            End Get
            Set(ByVal value As AnnotateViewer)

                ' The previous form and viewer are unhooked before switching, so assigning a
                ' viewer again does not leave duplicate handlers.
                If mParentWindow IsNot Nothing Then
                    RemoveHandler mParentWindow.ResizeBegin, AddressOf Window_ResizeBegin
                    RemoveHandler mParentWindow.Resize, AddressOf Window_Resize
                    RemoveHandler mParentWindow.ResizeEnd, AddressOf Window_ResizeEnd
                    RemoveHandler mParentWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged
                End If

                If mdotAnnotateViewer IsNot Nothing Then
                    RemoveHandler mdotAnnotateViewer.MouseWheel, AddressOf mdotAnnotateViewer_MouseWheel
                    RemoveHandler mdotAnnotateViewer.KeyDown, AddressOf mdotAnnotateViewer_KeyDown
                End If

                mdotAnnotateViewer = value

                If mdotAnnotateViewer IsNot Nothing Then
                    ' FindForm returns Nothing for a viewer that is not yet on a form, and the
                    ' AddHandler calls below need a form. So the viewer must already be placed on
                    ' its form before it is assigned here.
                    mParentWindow = mdotAnnotateViewer.FindForm()
                    AddHandler mParentWindow.ResizeBegin, AddressOf Window_ResizeBegin
                    AddHandler mParentWindow.Resize, AddressOf Window_Resize
                    AddHandler mParentWindow.ResizeEnd, AddressOf Window_ResizeEnd
                    AddHandler mParentWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged

                    AddHandler mdotAnnotateViewer.MouseWheel, AddressOf mdotAnnotateViewer_MouseWheel
                    AddHandler mdotAnnotateViewer.KeyDown, AddressOf mdotAnnotateViewer_KeyDown
                End If

            End Set

        End Property

        Private mParentWindow As Form
        Private mTopMostWindow As Form
        Public Property TopMostWindow() As Form
            Get
                Return mTopMostWindow
            End Get
            Set(ByVal value As Form)
                ' The four resize hooks move from the viewer's parent form, and from any previous
                ' top-most form, to the given form, so resizing that outer form drives
                ' fit-to-window. Viewer must be set first because mParentWindow comes from it.
                ' Nothing is rejected.
                If mdotAnnotateViewer Is Nothing Then
                    Throw New Exception("TopMostWindow cannot be set before setting Viewer property.")
                Else
                    If value Is Nothing Then
                        Throw New Exception("TopMostWindow cannot be set to null.")
                    Else
                        RemoveHandler mParentWindow.ResizeBegin, AddressOf Window_ResizeBegin
                        RemoveHandler mParentWindow.Resize, AddressOf Window_Resize
                        RemoveHandler mParentWindow.ResizeEnd, AddressOf Window_ResizeEnd
                        RemoveHandler mParentWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged

                        If mTopMostWindow IsNot Nothing Then
                            RemoveHandler mTopMostWindow.ResizeBegin, AddressOf Window_ResizeBegin
                            RemoveHandler mTopMostWindow.Resize, AddressOf Window_Resize
                            RemoveHandler mTopMostWindow.ResizeEnd, AddressOf Window_ResizeEnd
                            RemoveHandler mTopMostWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged
                        End If
                        mTopMostWindow = value
                        AddHandler mTopMostWindow.ResizeBegin, AddressOf Window_ResizeBegin
                        AddHandler mTopMostWindow.Resize, AddressOf Window_Resize
                        AddHandler mTopMostWindow.ResizeEnd, AddressOf Window_ResizeEnd
                        AddHandler mTopMostWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is the zoom ceiling: ZoomViewer clamps to it, and the menu disables Zoom In once it
        ''' is reached.
        ''' </summary>
        Private mMaxZoom As Double = 20.0
        ''' <summary>
        ''' These two flags make Resize switch on best fit once per drag. ResizeBegin arms them, the
        ''' first Resize acts, and ResizeEnd disarms them and records the result.
        ''' </summary>
        Private ResizeBeginFired As Boolean
        Private FirstResize As Boolean

#End Region

#Region "Windows Events"

        Private Sub Window_ResizeBegin(ByVal sender As Object, ByVal e As EventArgs)
            ' The flags are only armed while fit-to-window is on, so an ordinary window drag
            ' leaves the zoom alone.
            If tsmiFitToWindow.Checked Then
                ResizeBeginFired = True
            End If
        End Sub

        Private Sub Window_Resize(ByVal sender As Object, ByVal e As EventArgs)

            ' This acts once per drag. The viewer's best-fit autozoom then follows the size live,
            ' with both scroll bars enabled.
            If ResizeBeginFired AndAlso Not FirstResize Then
                FirstResize = True
                If tsmiFitToWindow.Checked Then
                    mdotAnnotateViewer.ScrollBarStyle = ScrollBarVisibility.Both
                    mdotAnnotateViewer.AutoZoom = AutoZoomMode.BestFit
                End If
            End If

        End Sub

        Private Sub Window_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs)
            ResizeBeginFired = False

            ' At the end of the drag, the best-fit zoom becomes the floor mFitZoom. Autozoom is
            ' then switched off so later zooming is manual, and the scroll bars are hidden.
            If FirstResize Then
                FirstResize = False
                If tsmiFitToWindow.Checked Then
                    mFitZoom = mdotAnnotateViewer.Zoom
                    mdotAnnotateViewer.AutoZoom = AutoZoomMode.None
                    mdotAnnotateViewer.ScrollBarStyle = ScrollBarVisibility.None
                End If
            End If

        End Sub

        Private Sub Window_ClientSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' This covers size changes without a drag, such as maximising. Best fit is set briefly
            ' so its zoom can be read into mFitZoom, and then manual zoom is restored.
            If tsmiFitToWindow.Checked Then
                mdotAnnotateViewer.AutoZoom = AutoZoomMode.BestFit
                mFitZoom = mdotAnnotateViewer.Zoom
                mdotAnnotateViewer.AutoZoom = AutoZoomMode.None
            End If
        End Sub

#End Region

#Region "Mouse Wheel Zooming"

        Private Sub mdotAnnotateViewer_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
            ' The zoom is anchored at the cursor, converted to viewer client coordinates. Any
            ' positive Delta zooms in by 0.2 and anything else zooms out by 0.2, so 1.0 becomes
            ' 1.2 or 0.8 before clamping.
            Dim loc As Point = mdotAnnotateViewer.PointToClient(Cursor.Position)

            If e.Delta > 0 Then
                ZoomViewer(mdotAnnotateViewer.Zoom + 0.2, loc)
            Else
                ZoomViewer(mdotAnnotateViewer.Zoom - 0.2, loc)
            End If
        End Sub

        Private Sub mdotAnnotateViewer_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            ' Ctrl with plus or minus (main keyboard or keypad) steps the zoom by 0.2, and Ctrl+0
            ' goes to 100%. These pass Point.Empty, so the zoom is not anchored at the cursor.
            If e.Control = True Then
                Select Case e.KeyCode
                    Case Keys.Add, Keys.Oemplus
                        ZoomViewer(mdotAnnotateViewer.Zoom + 0.2, Point.Empty)
                    Case Keys.Subtract, Keys.OemMinus
                        ZoomViewer(mdotAnnotateViewer.Zoom - 0.2, Point.Empty)
                    Case Keys.D0, Keys.NumPad0
                        ZoomViewer(1.0, Point.Empty)
                End Select
            End If
        End Sub

#End Region

#Region "Zoom Menu"

        ''' <summary>
        ''' This is the root Zoom menu item; the owner adds it to the viewer's context menu.
        ''' </summary>
        Private tsmiZoomTool As New ToolStripMenuItem("Zoom")
        Public ReadOnly Property ContextMenuStripItem() As ToolStripMenuItem
            Get
                Return tsmiZoomTool
            End Get
        End Property

        Private tsmiZoomIn As ToolStripMenuItem
        Private tsmiZoomOut As ToolStripMenuItem
        Private tsmiZoomTo100 As ToolStripMenuItem
        Private FitToWindowSeparator As ToolStripSeparator
        Private tsmiFitToWindow As ToolStripMenuItem
        Private tsmiResetWindow As ToolStripMenuItem

        ''' <summary>
        ''' This is the zoom floor: 1.0 until a fit-to-window calculation sets it, and reset back to
        ''' 1.0 by Reset Window. ZoomViewer never zooms below it.
        ''' </summary>
        Private mFitZoom As Double = 1.0

        Public Sub New()
            tsmiZoomTool.Name = "ZoomTool"
            AddHandler tsmiZoomTool.DropDownOpening, AddressOf tsmiZoomTool_DropDownOpening

            ' DropDownItems.Add with a click handler returns the item it creates. The item is kept
            ' so its Enabled and Checked state can be changed later.
            tsmiZoomIn = tsmiZoomTool.DropDownItems.Add("Zoom In", Nothing, AddressOf tsmiZoomIn_Click)
            ' ShortcutKeyDisplayString only shows the text in the menu; the keys themselves are
            ' handled in mdotAnnotateViewer_KeyDown.
            tsmiZoomIn.ShortcutKeyDisplayString = "Ctrl++"

            tsmiZoomOut = tsmiZoomTool.DropDownItems.Add("Zoom Out", Nothing, AddressOf tsmiZoomOut_Click)
            tsmiZoomOut.ShortcutKeyDisplayString = "Ctrl+-"

            tsmiZoomTo100 = tsmiZoomTool.DropDownItems.Add("Zoom to 100%", Nothing, AddressOf tsmiZoomTo100_Click)
            tsmiZoomTo100.ShortcutKeyDisplayString = "Ctrl+0"

            FitToWindowSeparator = New ToolStripSeparator()
            tsmiZoomTool.DropDownItems.Add(FitToWindowSeparator)

            tsmiFitToWindow = tsmiZoomTool.DropDownItems.Add("Fit To Window", Nothing, AddressOf tsmiFitToWindow_Click)

            tsmiZoomTool.DropDownItems.Add(New ToolStripSeparator())

            tsmiResetWindow = tsmiZoomTool.DropDownItems.Add("Reset Window", Nothing, AddressOf tsmiResetWindow_Click)
        End Sub

        Private Sub tsmiZoomTool_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            ' MenuOpening is raised first. Zoom In is then enabled only below mMaxZoom and Zoom
            ' Out only above mFitZoom, matching the limits ZoomViewer clamps to.
            RaiseEvent MenuOpening(Me)

            If mdotAnnotateViewer.Zoom >= mMaxZoom Then
                tsmiZoomIn.Enabled = False
            Else
                tsmiZoomIn.Enabled = True
            End If

            If mdotAnnotateViewer.Zoom <= mFitZoom Then
                tsmiZoomOut.Enabled = False
            Else
                tsmiZoomOut.Enabled = True
            End If

        End Sub

        Private Sub tsmiZoomIn_Click(ByVal sender As Object, ByVal e As EventArgs)
            ZoomViewer(mdotAnnotateViewer.Zoom + 0.2, Point.Empty)
        End Sub

        Private Sub tsmiZoomOut_Click(ByVal sender As Object, ByVal e As EventArgs)
            ZoomViewer(mdotAnnotateViewer.Zoom - 0.2, Point.Empty)
        End Sub

        Private Sub tsmiZoomTo100_Click(ByVal sender As Object, ByVal e As EventArgs)
            ZoomViewer(1.0, Point.Empty)
        End Sub

        ''' <summary>
        ''' The request is clamped to [mFitZoom, mMaxZoom], and nothing happens if the result equals
        ''' the current zoom. With no cursor point, or no image, the method only sets Zoom and
        ''' reports (-1, -1). Otherwise it keeps the image pixel under the cursor at the same place
        ''' on screen.
        ''' </summary>
        Public Sub ZoomViewer(ByVal NewZoomLevel As Double, ByVal loc As Point)

            If NewZoomLevel < mFitZoom Then
                NewZoomLevel = mFitZoom
            End If

            If NewZoomLevel > mMaxZoom Then
                NewZoomLevel = mMaxZoom
            End If

            Dim oldZoom As Double = mdotAnnotateViewer.Zoom
            If NewZoomLevel <> oldZoom Then
                If loc.IsEmpty OrElse CType(mdotAnnotateViewer, WorkspaceViewer).Image Is Nothing Then
                    mdotAnnotateViewer.Zoom = NewZoomLevel
                    RaiseEvent ViewerZoomed(Me, NewZoomLevel, New Point(-1, -1))
                Else

                    Dim imageSize As Size = CType(mdotAnnotateViewer, WorkspaceViewer).Image.Size
                    Dim clientArea As Size = mdotAnnotateViewer.ClientSize
                    Dim visibleHorizontalSize As Integer = Convert.ToInt32(Math.Min(clientArea.Width / oldZoom, imageSize.Width / oldZoom))
                    Dim visibleVerticleSize As Integer = Convert.ToInt32(Math.Min(clientArea.Height / oldZoom, imageSize.Height / oldZoom))

                    Dim scrollY As Integer = Convert.ToInt32(Math.Abs(mdotAnnotateViewer.ScrollPosition.X) / oldZoom)
                    Dim scrollX As Integer = Convert.ToInt32(Math.Abs(mdotAnnotateViewer.ScrollPosition.Y) / oldZoom)

                    ' offset is the image pixel under the cursor: the cursor position minus the
                    ' image's on-screen origin, divided by the old zoom.
                    Dim offset As PointF = CType(New Point(CInt((loc.X - mdotAnnotateViewer.ImagePosition.X) / oldZoom), CInt((loc.Y - mdotAnnotateViewer.ImagePosition.Y) / oldZoom)), PointF)
                    Dim rectView As New Rectangle(scrollY, scrollX, visibleHorizontalSize, visibleVerticleSize)

                    Dim newCenter As Point = New Point(CInt(rectView.Left + offset.X), CInt(rectView.Top + offset.Y))

                    visibleHorizontalSize = Convert.ToInt32(Math.Min(clientArea.Width / NewZoomLevel, imageSize.Width / NewZoomLevel))
                    visibleVerticleSize = Convert.ToInt32(Math.Min(clientArea.Height / NewZoomLevel, imageSize.Height / NewZoomLevel))

                    scrollY = Convert.ToInt32(Math.Abs(newCenter.X * NewZoomLevel))
                    scrollX = Convert.ToInt32(Math.Abs(newCenter.Y * NewZoomLevel))

                    If scrollY < 0 Then
                        scrollY = 0
                    End If

                    If scrollX < 0 Then
                        scrollX = 0
                    End If

                    Dim scrollBarLocX As Integer = CInt(imageSize.Width - imageSize.Width * NewZoomLevel - 15)
                    Dim scrollBarLocY As Integer = CInt(imageSize.Height - imageSize.Height * NewZoomLevel - 15)

                    ' Layout is suspended so that the new Zoom and ScrollPosition are both applied
                    ' before the viewer lays out again.
                    mdotAnnotateViewer.SuspendLayout()
                    mdotAnnotateViewer.Zoom = NewZoomLevel

                    Dim x As Integer = CInt((NewZoomLevel * scrollBarLocX) + newCenter.X + 7)
                    Dim y As Integer = scrollBarLocY + newCenter.Y - 7

                    ' The pixel at offset lands at NewZoomLevel × offset in the zoomed image, and
                    ' the scroll position moves it back under the cursor. For example, at zoom 1.0
                    ' with the image origin at (0, 0) and the cursor at (100, 50), zooming to 2.0
                    ' sets (-(200 − 100), -(100 − 50)) = (-100, -50).
                    mdotAnnotateViewer.ScrollPosition = New Point(-CInt(NewZoomLevel * offset.X - loc.X), -CInt(NewZoomLevel * offset.Y - loc.Y))

                    mdotAnnotateViewer.ResumeLayout()

                    ' The scroll position is read back from the viewer after the change, so the
                    ' partner receives exactly what was applied.
                    RaiseEvent ViewerZoomed(Me, NewZoomLevel, mdotAnnotateViewer.ScrollPosition)
                End If
            End If
        End Sub

        Private Sub tsmiFitToWindow_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' The check is toggled by hand and then applied through FitToWindow, so the menu item
            ' and the property share one path.
            tsmiFitToWindow.Checked = Not tsmiFitToWindow.Checked
            FitToWindow = tsmiFitToWindow.Checked
        End Sub

        Public Property FitToWindow() As Boolean
            Get
                Return tsmiFitToWindow.Checked
            End Get
            Set(ByVal value As Boolean)
                ' Turning fit on runs best fit once and makes its zoom the floor. Turning it off
                ' makes the current zoom the floor. Either way autozoom ends as None, so zooming
                ' stays manual. Viewer must be set first.
                If mdotAnnotateViewer Is Nothing Then
                    Throw New Exception("IsFitToWindow cannot be set before setting Viewer property.")
                Else
                    tsmiFitToWindow.Checked = value
                    If tsmiFitToWindow.Checked Then
                        mdotAnnotateViewer.AutoZoom = AutoZoomMode.BestFit
                    End If
                    mFitZoom = mdotAnnotateViewer.Zoom
                    mdotAnnotateViewer.AutoZoom = AutoZoomMode.None
                End If
            End Set
        End Property

        Private Sub tsmiResetWindow_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Floor and zoom both return to 1.0, then WindowReset is raised.
            mFitZoom = 1.0
            mdotAnnotateViewer.Zoom = mFitZoom
            RaiseEvent WindowReset(Me)
        End Sub

#End Region

#Region "IDisposable"

        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The handlers attached to menu items, to the parent and top-most forms, and to the
            ' viewer are all detached, so those objects stop calling into this tool. disposedValue
            ' makes repeated calls do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    RemoveHandler tsmiZoomTool.DropDownOpening, AddressOf tsmiZoomTool_DropDownOpening
                    RemoveHandler tsmiZoomIn.Click, AddressOf tsmiZoomIn_Click
                    RemoveHandler tsmiZoomOut.Click, AddressOf tsmiZoomOut_Click
                    RemoveHandler tsmiZoomTo100.Click, AddressOf tsmiZoomTo100_Click
                    RemoveHandler tsmiFitToWindow.Click, AddressOf tsmiFitToWindow_Click
                    RemoveHandler tsmiResetWindow.Click, AddressOf tsmiResetWindow_Click

                    If mParentWindow IsNot Nothing Then
                        RemoveHandler mParentWindow.ResizeBegin, AddressOf Window_ResizeBegin
                        RemoveHandler mParentWindow.Resize, AddressOf Window_Resize
                        RemoveHandler mParentWindow.ResizeEnd, AddressOf Window_ResizeEnd
                        RemoveHandler mParentWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged
                    End If

                    If mTopMostWindow IsNot Nothing Then
                        RemoveHandler mTopMostWindow.ResizeBegin, AddressOf Window_ResizeBegin
                        RemoveHandler mTopMostWindow.Resize, AddressOf Window_Resize
                        RemoveHandler mTopMostWindow.ResizeEnd, AddressOf Window_ResizeEnd
                        RemoveHandler mTopMostWindow.ClientSizeChanged, AddressOf Window_ClientSizeChanged
                    End If

                    If mdotAnnotateViewer IsNot Nothing Then
                        RemoveHandler mdotAnnotateViewer.MouseWheel, AddressOf mdotAnnotateViewer_MouseWheel
                        RemoveHandler mdotAnnotateViewer.KeyDown, AddressOf mdotAnnotateViewer_KeyDown
                    End If

                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

#End Region

    End Class

End Class
