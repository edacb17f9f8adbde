' Stand-in for the maker's VelmeRel.AtalasoftSupport.ZoomTool: zooms an Atalasoft annotate viewer by mouse
' wheel, Ctrl+key and a "Zoom" menu, fits it to its window, zooms to named targets the owner handles, and sizes
' the viewer's window to a rectangle.
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging.WinControls

Namespace VelmeRel.AtalasoftSupport

    Public Class ZoomTool

        ''' <summary>A named area the menu offers to zoom to and/or size the window to; the owner handles the
        ''' ZoomToTarget and SizeWindowToTarget events with its name.</summary>
        Public Class ZoomTarget
            Public ReadOnly Property Name As String
            Public ReadOnly Property SizeWindowToTargetOffered As Boolean
            Public ReadOnly Property ZoomToTargetOffered As Boolean
            Public Property Enabled As Boolean = True

            Public Sub New(Name As String, SizeWindowToTarget As Boolean, ZoomToTarget As Boolean)
                Me.Name = Name
                SizeWindowToTargetOffered = SizeWindowToTarget
                ZoomToTargetOffered = ZoomToTarget
            End Sub
        End Class

        Public Event MenuOpening(sender As Object)
        Public Event WindowReset(sender As Object)
        Public Event ZoomToTarget(sender As Object, TargetName As String)
        Public Event SizeWindowToTarget(sender As Object, TargetName As String)

        Public ReadOnly Property TargetList As New List(Of ZoomTarget)
        Public ReadOnly Property ContextMenuStripItem As New ToolStripMenuItem("Zoom") With {.Name = "ZoomTool"}
        Public Property MinimumZoom As Double = 0.05
        Public Property MaximumZoom As Double = 20.0

        Private Const ZoomStep As Double = 1.25
        Private mViewer As AnnotateViewer
        Private ReadOnly tsmiFitToWindow As New ToolStripMenuItem("Fit To Window")
        Private ReadOnly mTargetItems As New List(Of ToolStripItem)

        Public Sub New()
            With ContextMenuStripItem.DropDownItems
                .Add("Zoom In", Nothing, Sub() ZoomViewer(mViewer.Zoom * ZoomStep, Point.Empty))
                .Add("Zoom Out", Nothing, Sub() ZoomViewer(mViewer.Zoom / ZoomStep, Point.Empty))
                .Add("Zoom to 100%", Nothing, Sub() ZoomViewer(1.0, Point.Empty))
                .Add(New ToolStripSeparator())
                .Add(tsmiFitToWindow)
                .Add(New ToolStripSeparator())
                .Add("Reset Window", Nothing, AddressOf ResetWindow)
            End With
            CType(ContextMenuStripItem.DropDownItems(0), ToolStripMenuItem).ShortcutKeyDisplayString = "Ctrl++"
            CType(ContextMenuStripItem.DropDownItems(1), ToolStripMenuItem).ShortcutKeyDisplayString = "Ctrl+-"
            CType(ContextMenuStripItem.DropDownItems(2), ToolStripMenuItem).ShortcutKeyDisplayString = "Ctrl+0"
            AddHandler tsmiFitToWindow.Click, Sub() FitToWindow = Not FitToWindow
            AddHandler ContextMenuStripItem.DropDownOpening, AddressOf Menu_DropDownOpening
        End Sub

        Public Property Viewer As AnnotateViewer
            Get
                Return mViewer
            End Get
            Set(value As AnnotateViewer)
                If mViewer IsNot Nothing Then
                    RemoveHandler mViewer.MouseWheel, AddressOf Viewer_MouseWheel
                    RemoveHandler mViewer.KeyDown, AddressOf Viewer_KeyDown
                End If
                mViewer = value
                If mViewer IsNot Nothing Then
                    AddHandler mViewer.MouseWheel, AddressOf Viewer_MouseWheel
                    AddHandler mViewer.KeyDown, AddressOf Viewer_KeyDown
                End If
            End Set
        End Property

        ''' <summary>While on, the viewer fits the image into its window, also as the window is resized.</summary>
        Public Property FitToWindow As Boolean
            Get
                Return tsmiFitToWindow.Checked
            End Get
            Set(value As Boolean)
                tsmiFitToWindow.Checked = value
                mViewer.AutoZoom = If(value, AutoZoomMode.BestFit, AutoZoomMode.None)
            End Set
        End Property

        ''' <summary>Zooms to NewZoom (kept within MinimumZoom..MaximumZoom), keeping the image point under Anchor
        ''' (the middle of the view for Point.Empty) where it is.</summary>
        Public Sub ZoomViewer(NewZoom As Double, Anchor As Point)
            NewZoom = Math.Max(MinimumZoom, Math.Min(MaximumZoom, NewZoom))
            Dim view = mViewer.DisplayRectangle
            If Anchor.IsEmpty Then Anchor = New Point(view.Width \ 2, view.Height \ 2)
            Dim oldZoom = mViewer.Zoom, oldPos = mViewer.ScrollPosition
            Dim imageX = (Anchor.X - oldPos.X) / oldZoom, imageY = (Anchor.Y - oldPos.Y) / oldZoom
            tsmiFitToWindow.Checked = False
            mViewer.Zoom = NewZoom
            mViewer.ScrollPosition = New Point(CInt(Anchor.X - imageX * NewZoom), CInt(Anchor.Y - imageY * NewZoom))
        End Sub

        ''' <summary>Zooms so the image rectangle fills the view and centres it.</summary>
        Public Sub ZoomToRectangle(Bounds As Rectangle)
            If Bounds.Width <= 0 OrElse Bounds.Height <= 0 Then Return
            Dim view = mViewer.DisplayRectangle
            Dim z = Math.Max(MinimumZoom, Math.Min(MaximumZoom, Math.Min(view.Width / Bounds.Width, view.Height / Bounds.Height)))
            tsmiFitToWindow.Checked = False
            mViewer.Zoom = z
            mViewer.ScrollPosition = New Point(CInt((view.Width - Bounds.Width * z) / 2 - Bounds.X * z),
                                               CInt((view.Height - Bounds.Height * z) / 2 - Bounds.Y * z))
        End Sub

        ''' <summary>Shows the image rectangle at 100% and sizes the viewer's window to just hold it.</summary>
        Public Sub SizeWindowToRectangle(Bounds As Rectangle)
            If Bounds.Width <= 0 OrElse Bounds.Height <= 0 Then Return
            Dim form = mViewer.FindForm()
            tsmiFitToWindow.Checked = False
            mViewer.Zoom = 1.0
            If form IsNot Nothing Then
                Dim view = mViewer.DisplayRectangle
                form.ClientSize = New Size(form.ClientSize.Width + Bounds.Width - view.Width, form.ClientSize.Height + Bounds.Height - view.Height)
            End If
            mViewer.ScrollPosition = New Point(-Bounds.X, -Bounds.Y)
        End Sub

        Private Sub ResetWindow(sender As Object, e As EventArgs)
            FitToWindow = False
            mViewer.Zoom = 1.0
            RaiseEvent WindowReset(Me)
        End Sub

        Private Sub Menu_DropDownOpening(sender As Object, e As EventArgs)
            RaiseEvent MenuOpening(Me)
            Dim items = ContextMenuStripItem.DropDownItems
            For Each item In mTargetItems
                items.Remove(item)
            Next
            mTargetItems.Clear()
            For Each t In TargetList
                Dim name = t.Name
                If t.ZoomToTargetOffered Then mTargetItems.Add(New ToolStripMenuItem("Zoom to " & name, Nothing, Sub() RaiseEvent ZoomToTarget(Me, name)) With {.Enabled = t.Enabled})
                If t.SizeWindowToTargetOffered Then mTargetItems.Add(New ToolStripMenuItem("Size Window to " & name, Nothing, Sub() RaiseEvent SizeWindowToTarget(Me, name)) With {.Enabled = t.Enabled})
            Next
            If mTargetItems.Count > 0 Then mTargetItems.Insert(0, New ToolStripSeparator())
            Dim at = items.IndexOf(tsmiFitToWindow) + 1
            For i = 0 To mTargetItems.Count - 1
                items.Insert(at + i, mTargetItems(i))
            Next
            items(0).Enabled = mViewer.Zoom < MaximumZoom
            items(1).Enabled = mViewer.Zoom > MinimumZoom
        End Sub

        Private Sub Viewer_MouseWheel(sender As Object, e As MouseEventArgs)
            ZoomViewer(If(e.Delta > 0, mViewer.Zoom * ZoomStep, mViewer.Zoom / ZoomStep), e.Location)
        End Sub

        Private Sub Viewer_KeyDown(sender As Object, e As KeyEventArgs)
            If Not e.Control Then Return
            Select Case e.KeyCode
                Case Keys.Add, Keys.Oemplus : ZoomViewer(mViewer.Zoom * ZoomStep, Point.Empty)
                Case Keys.Subtract, Keys.OemMinus : ZoomViewer(mViewer.Zoom / ZoomStep, Point.Empty)
                Case Keys.D0, Keys.NumPad0 : ZoomViewer(1.0, Point.Empty)
                Case Else : Return
            End Select
            e.Handled = True
        End Sub
    End Class

End Namespace
