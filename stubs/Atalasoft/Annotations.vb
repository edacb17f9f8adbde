' Stand-in for Atalasoft DotAnnotate (Atalasoft.Annotate, Atalasoft.Annotate.UI): not served by any registry.
' AnnotateViewer paints its image and its layers of annotations, and lets the user select, move and resize them.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls

Namespace Atalasoft.Annotate

    ''' <summary>An outline colour and width, in image pixels.</summary>
    Public Class AnnotationPen
        Public Property Color As Color
        Public Property Width As Single = 1

        Public Sub New(color As Color)
            Me.Color = color
        End Sub

        Friend Function ToPen() As Pen
            Return New Pen(Color, Width)
        End Function
    End Class

    Public Class AnnotationBrush
        Public Property Color As Color

        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    ''' <summary>While locked (as it is when made) the user can't select, move or resize what it guards.</summary>
    Public Class AnnotationLock
        Private mLocked As Boolean = True

        Public ReadOnly Property Locked As Boolean
            Get
                Return mLocked
            End Get
        End Property

        Public Sub Lock()
            mLocked = True
        End Sub

        Public Sub Unlock()
            mLocked = False
        End Sub
    End Class

    Public Enum ChangePositionMethod
        BringToFront
        Top = BringToFront
    End Enum

End Namespace

Namespace Atalasoft.Annotate.UI

    ''' <summary>
    ''' One annotation, in image coordinates. A derived class draws itself in RenderAnnotation; the viewer
    ''' raises Moving/Resizing while the user drags it and Moved/Resized when the drag ends.
    ''' </summary>
    Public MustInherit Class AnnotationUI
        Private mBounds As RectangleF
        Private mRotation As Single
        Private mVisible As Boolean = True
        Private mSelected As Boolean
        Private mParent As LayerAnnotation

        Public Event Moving(sender As Object, e As EventArgs)
        Public Event Moved(sender As Object, e As EventArgs)
        Public Event Resizing(sender As Object, e As EventArgs)
        Public Event Resized(sender As Object, e As EventArgs)

        Public Property Name As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property Tag As Object
        ''' <summary>The annotation's own data, as its class defines it.</summary>
        Public Property Data As Object
        Public Property Security As AnnotationLock
        Public Property CanMove As Boolean = True
        Public Property CanResize As Boolean = True
        Public Property CanRotate As Boolean = True
        Public Property CanMirror As Boolean = True
        Public Property CanSelect As Boolean = True

        Public Overridable Property Location As PointF
            Get
                Return mBounds.Location
            End Get
            Set(value As PointF)
                mBounds.Location = value
                NotifyChanged()
            End Set
        End Property

        Public Overridable Property Size As SizeF
            Get
                Return mBounds.Size
            End Get
            Set(value As SizeF)
                mBounds.Size = value
                NotifyChanged()
            End Set
        End Property

        Public ReadOnly Property Bounds As RectangleF
            Get
                Return New RectangleF(Location, Size)
            End Get
        End Property

        ''' <summary>Degrees clockwise about the centre of Bounds.</summary>
        Public Property Rotation As Single
            Get
                Return mRotation
            End Get
            Set(value As Single)
                mRotation = value
                NotifyChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return mVisible
            End Get
            Set(value As Boolean)
                mVisible = value
                NotifyChanged()
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return mSelected
            End Get
            Set(value As Boolean)
                If value = mSelected Then Return
                mSelected = value
                NotifyChanged()
                Dim c As AnnotationController = Controller
                If c IsNot Nothing Then c.OnSelectionChanged()
            End Set
        End Property

        Friend Sub SetSelectedQuietly(value As Boolean)
            mSelected = value
        End Sub

        Public ReadOnly Property ParentLayer As LayerAnnotation
            Get
                Return mParent
            End Get
        End Property

        Friend Sub SetParent(layer As LayerAnnotation)
            mParent = layer
        End Sub

        Friend Overridable ReadOnly Property Controller As AnnotationController
            Get
                Return If(mParent Is Nothing, Nothing, mParent.Controller)
            End Get
        End Property

        ''' <summary>Locked by its own Security or by a layer it lies in.</summary>
        Friend ReadOnly Property IsLocked As Boolean
            Get
                If Security IsNot Nothing AndAlso Security.Locked Then Return True
                Return mParent IsNot Nothing AndAlso mParent.IsLocked
            End Get
        End Property

        ''' <summary>Repaints the viewer that shows this annotation.</summary>
        Protected Sub NotifyChanged()
            Dim c As AnnotationController = Controller
            If c IsNot Nothing Then c.Viewer.Invalidate()
        End Sub

        Friend Sub RaiseDragEvent(resize As Boolean, finished As Boolean)
            If resize AndAlso finished Then
                RaiseEvent Resized(Me, EventArgs.Empty)
            ElseIf resize Then
                RaiseEvent Resizing(Me, EventArgs.Empty)
            ElseIf finished Then
                RaiseEvent Moved(Me, EventArgs.Empty)
            Else
                RaiseEvent Moving(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>Draws the annotation in image coordinates; the caller has applied Rotation.</summary>
        Protected MustOverride Sub RenderAnnotation(g As Graphics)

        Friend Sub Paint(g As Graphics)
            If Not mVisible Then Return
            Dim state As GraphicsState = g.Save()
            If mRotation <> 0 Then
                Dim b As RectangleF = Bounds
                g.TranslateTransform(b.X + b.Width / 2, b.Y + b.Height / 2)
                g.RotateTransform(mRotation)
                g.TranslateTransform(-(b.X + b.Width / 2), -(b.Y + b.Height / 2))
            End If
            RenderAnnotation(g)
            g.Restore(state)
        End Sub

        ''' <summary>Whether an image point lies on the annotation, within a tolerance in image pixels.</summary>
        Public Overridable Function HitTest(point As PointF, tolerance As Single) As Boolean
            Dim p As PointF = point
            If mRotation <> 0 Then
                Dim b As RectangleF = Bounds
                Dim m As New Matrix()
                m.RotateAt(-mRotation, New PointF(b.X + b.Width / 2, b.Y + b.Height / 2))
                Dim pts() As PointF = {point}
                m.TransformPoints(pts)
                p = pts(0)
            End If
            Dim r As RectangleF = Normalized(Bounds)
            r.Inflate(tolerance, tolerance)
            Return r.Contains(p)
        End Function

        Friend Shared Function Normalized(r As RectangleF) As RectangleF
            Return RectangleF.FromLTRB(Math.Min(r.Left, r.Right), Math.Min(r.Top, r.Bottom), Math.Max(r.Left, r.Right), Math.Max(r.Top, r.Bottom))
        End Function
    End Class

    ''' <summary>A filled and outlined rectangle.</summary>
    Public Class RectangleAnnotation
        Inherits AnnotationUI

        Public Property Fill As AnnotationBrush
        Public Property Outline As AnnotationPen = New AnnotationPen(Color.Black)

        Protected Overrides Sub RenderAnnotation(g As Graphics)
            Dim r As RectangleF = Normalized(Bounds)
            If Fill IsNot Nothing AndAlso Fill.Color.A > 0 Then
                Using b As New SolidBrush(Fill.Color)
                    FillShape(g, b, r)
                End Using
            End If
            If Outline IsNot Nothing Then
                Using p As Pen = Outline.ToPen()
                    DrawShape(g, p, r)
                End Using
            End If
        End Sub

        Protected Overridable Sub FillShape(g As Graphics, brush As Brush, r As RectangleF)
            g.FillRectangle(brush, r)
        End Sub

        Protected Overridable Sub DrawShape(g As Graphics, pen As Pen, r As RectangleF)
            g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
        End Sub
    End Class

    ''' <summary>A filled and outlined ellipse inside Bounds.</summary>
    Public Class EllipseAnnotation
        Inherits RectangleAnnotation

        Protected Overrides Sub FillShape(g As Graphics, brush As Brush, r As RectangleF)
            g.FillEllipse(brush, r)
        End Sub

        Protected Overrides Sub DrawShape(g As Graphics, pen As Pen, r As RectangleF)
            g.DrawEllipse(pen, r)
        End Sub
    End Class

    ''' <summary>A straight line from StartPoint to EndPoint; Location and Size are its bounding box.</summary>
    Public Class LineAnnotation
        Inherits AnnotationUI

        Private mStart, mEnd As PointF

        Public Property Outline As AnnotationPen = New AnnotationPen(Color.Black)

        Public Property StartPoint As PointF
            Get
                Return mStart
            End Get
            Set(value As PointF)
                mStart = value
                NotifyChanged()
            End Set
        End Property

        Public Property EndPoint As PointF
            Get
                Return mEnd
            End Get
            Set(value As PointF)
                mEnd = value
                NotifyChanged()
            End Set
        End Property

        Public Overrides Property Location As PointF
            Get
                Return New PointF(Math.Min(mStart.X, mEnd.X), Math.Min(mStart.Y, mEnd.Y))
            End Get
            Set(value As PointF)
                Dim dx As Single = value.X - Location.X, dy As Single = value.Y - Location.Y
                mStart = New PointF(mStart.X + dx, mStart.Y + dy)
                mEnd = New PointF(mEnd.X + dx, mEnd.Y + dy)
                NotifyChanged()
            End Set
        End Property

        Public Overrides Property Size As SizeF
            Get
                Return New SizeF(Math.Abs(mEnd.X - mStart.X), Math.Abs(mEnd.Y - mStart.Y))
            End Get
            Set(value As SizeF)
                Dim origin As PointF = Location
                Dim old As SizeF = Size
                mStart = Scale(mStart, origin, old, value)
                mEnd = Scale(mEnd, origin, old, value)
                NotifyChanged()
            End Set
        End Property

        Private Shared Function Scale(p As PointF, origin As PointF, oldSize As SizeF, newSize As SizeF) As PointF
            Dim fx As Single = If(oldSize.Width = 0, 0, newSize.Width / oldSize.Width)
            Dim fy As Single = If(oldSize.Height = 0, 0, newSize.Height / oldSize.Height)
            Return New PointF(origin.X + (p.X - origin.X) * fx, origin.Y + (p.Y - origin.Y) * fy)
        End Function

        Protected Overrides Sub RenderAnnotation(g As Graphics)
            If Outline Is Nothing Then Return
            Using p As Pen = Outline.ToPen()
                g.DrawLine(p, mStart, mEnd)
            End Using
        End Sub

        Public Overrides Function HitTest(point As PointF, tolerance As Single) As Boolean
            Dim dx As Double = mEnd.X - mStart.X, dy As Double = mEnd.Y - mStart.Y
            Dim lengthSquared As Double = dx * dx + dy * dy
            Dim t As Double = If(lengthSquared = 0, 0, Math.Max(0, Math.Min(1, ((point.X - mStart.X) * dx + (point.Y - mStart.Y) * dy) / lengthSquared)))
            Dim ex As Double = point.X - (mStart.X + t * dx), ey As Double = point.Y - (mStart.Y + t * dy)
            Dim reach As Double = tolerance + If(Outline Is Nothing, 0, Outline.Width / 2)
            Return ex * ex + ey * ey <= reach * reach
        End Function
    End Class

    ''' <summary>A group of annotations drawn in order, the last on top.</summary>
    Public Class LayerAnnotation
        Inherits AnnotationUI

        Private ReadOnly mItems As AnnotationUICollection
        Friend mController As AnnotationController

        Public Sub New()
            mItems = New AnnotationUICollection(Me)
        End Sub

        Public ReadOnly Property Items As AnnotationUICollection
            Get
                Return mItems
            End Get
        End Property

        Friend Overrides ReadOnly Property Controller As AnnotationController
            Get
                Return If(mController, MyBase.Controller)
            End Get
        End Property

        Friend Sub ItemsChanged()
            NotifyChanged()
        End Sub

        Protected Overrides Sub RenderAnnotation(g As Graphics)
            For Each item As AnnotationUI In mItems.ToArray()
                item.Paint(g)
            Next
        End Sub

        ''' <summary>The topmost visible, selectable and unlocked item at the point, searching sublayers too.</summary>
        Friend Function FindAt(point As PointF, tolerance As Single) As AnnotationUI
            If Not Visible OrElse IsLocked Then Return Nothing
            For i As Integer = mItems.Count - 1 To 0 Step -1
                Dim item As AnnotationUI = mItems(i)
                Dim sublayer As LayerAnnotation = TryCast(item, LayerAnnotation)
                If sublayer IsNot Nothing Then
                    Dim found As AnnotationUI = sublayer.FindAt(point, tolerance)
                    If found IsNot Nothing Then Return found
                ElseIf item.Visible AndAlso item.CanSelect AndAlso Not item.IsLocked AndAlso item.HitTest(point, tolerance) Then
                    Return item
                End If
            Next
            Return Nothing
        End Function

        Friend Sub CollectSelected(list As List(Of AnnotationUI))
            For Each item As AnnotationUI In mItems
                Dim sublayer As LayerAnnotation = TryCast(item, LayerAnnotation)
                If sublayer IsNot Nothing Then
                    sublayer.CollectSelected(list)
                ElseIf item.Selected Then
                    list.Add(item)
                End If
            Next
        End Sub
    End Class

    ''' <summary>A list of annotations; it converts to an AnnotationUI array.</summary>
    Public Class AnnotationUICollection
        Inherits Collection(Of AnnotationUI)

        Private ReadOnly mOwner As LayerAnnotation

        Friend Sub New(owner As LayerAnnotation)
            mOwner = owner
        End Sub

        Friend Sub New(items As IList(Of AnnotationUI))
            MyBase.New(items)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As AnnotationUI)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            MyBase.InsertItem(index, item)
            Adopt(item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As AnnotationUI)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            Release(Me(index))
            MyBase.SetItem(index, item)
            Adopt(item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As AnnotationUI = Me(index)
            MyBase.RemoveItem(index)
            Release(item)
        End Sub

        Protected Overrides Sub ClearItems()
            Dim items() As AnnotationUI = Me.ToArray()
            MyBase.ClearItems()
            For Each item As AnnotationUI In items
                Release(item)
            Next
        End Sub

        Private Sub Adopt(item As AnnotationUI)
            If mOwner Is Nothing Then Return
            item.SetParent(mOwner)
            mOwner.ItemsChanged()
        End Sub

        Private Sub Release(item As AnnotationUI)
            If mOwner Is Nothing Then Return
            mOwner.ItemsChanged()
            Dim wasSelected As Boolean = item.Selected AndAlso mOwner.Controller IsNot Nothing
            item.SetParent(Nothing)
            If wasSelected Then mOwner.Controller.OnSelectionChanged()
        End Sub

        Public Shared Widening Operator CType(items As AnnotationUICollection) As AnnotationUI()
            If items Is Nothing Then Return Nothing
            Return items.ToArray()
        End Operator
    End Class

    ''' <summary>The layers of an AnnotateViewer, drawn in order, with the selection and the active annotation.</summary>
    Public Class AnnotationController
        Private ReadOnly mViewer As AnnotateViewer
        Private ReadOnly mLayers As LayerCollection
        Private mActive As AnnotationUI

        Public Event SelectionChanged As EventHandler

        Friend Sub New(viewer As AnnotateViewer)
            mViewer = viewer
            mLayers = New LayerCollection(Me)
        End Sub

        Friend ReadOnly Property Viewer As AnnotateViewer
            Get
                Return mViewer
            End Get
        End Property

        Public ReadOnly Property Layers As LayerCollection
            Get
                Return mLayers
            End Get
        End Property

        ''' <summary>The layer that new annotations go to.</summary>
        Public Property CurrentLayer As LayerAnnotation

        ''' <summary>The annotation the user last clicked, while it is still shown here.</summary>
        Public Property ActiveAnnotation As AnnotationUI
            Get
                If mActive IsNot Nothing AndAlso mActive.Controller IsNot Me Then mActive = Nothing
                Return mActive
            End Get
            Set(value As AnnotationUI)
                mActive = value
            End Set
        End Property

        Public ReadOnly Property SelectedAnnotations As AnnotationUICollection
            Get
                Dim list As New List(Of AnnotationUI)
                For Each layer As LayerAnnotation In mLayers
                    layer.CollectSelected(list)
                Next
                Return New AnnotationUICollection(list)
            End Get
        End Property

        ''' <summary>Moves a layer among the layers, or an annotation within its layer, to the top.</summary>
        Public Sub ChangeAnnotationPosition(annotation As AnnotationUI, method As ChangePositionMethod)
            Dim layer As LayerAnnotation = TryCast(annotation, LayerAnnotation)
            If layer IsNot Nothing AndAlso mLayers.Contains(layer) Then
                mLayers.Remove(layer)
                mLayers.Add(layer)
            ElseIf annotation IsNot Nothing AndAlso annotation.ParentLayer IsNot Nothing Then
                Dim items As AnnotationUICollection = annotation.ParentLayer.Items
                items.Remove(annotation)
                items.Add(annotation)
            Else
                Throw New ArgumentException("The annotation is not in this viewer.")
            End If
            mViewer.Invalidate()
        End Sub

        ''' <summary>Selects only the given annotation, or nothing.</summary>
        Friend Sub SelectOnly(annotation As AnnotationUI)
            Dim changed As Boolean = False
            For Each a As AnnotationUI In SelectedAnnotations
                If a IsNot annotation Then
                    a.SetSelectedQuietly(False)
                    changed = True
                End If
            Next
            If annotation IsNot Nothing AndAlso Not annotation.Selected Then
                annotation.SetSelectedQuietly(True)
                changed = True
            End If
            mViewer.Invalidate()
            If changed Then OnSelectionChanged()
        End Sub

        Friend Function FindAt(point As PointF, tolerance As Single) As AnnotationUI
            For i As Integer = mLayers.Count - 1 To 0 Step -1
                Dim found As AnnotationUI = mLayers(i).FindAt(point, tolerance)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Friend Sub OnSelectionChanged()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Public Class LayerCollection
            Inherits Collection(Of LayerAnnotation)

            Private ReadOnly mOwner As AnnotationController

            Friend Sub New(owner As AnnotationController)
                mOwner = owner
            End Sub

            Protected Overrides Sub InsertItem(index As Integer, item As LayerAnnotation)
                If item Is Nothing Then Throw New ArgumentNullException("item")
                MyBase.InsertItem(index, item)
                item.mController = mOwner
                mOwner.Viewer.Invalidate()
            End Sub

            Protected Overrides Sub SetItem(index As Integer, item As LayerAnnotation)
                If item Is Nothing Then Throw New ArgumentNullException("item")
                Me(index).mController = Nothing
                MyBase.SetItem(index, item)
                item.mController = mOwner
                mOwner.Viewer.Invalidate()
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Me(index).mController = Nothing
                MyBase.RemoveItem(index)
                mOwner.Viewer.Invalidate()
            End Sub

            Protected Overrides Sub ClearItems()
                For Each layer As LayerAnnotation In Me
                    layer.mController = Nothing
                Next
                MyBase.ClearItems()
                mOwner.Viewer.Invalidate()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' A WorkspaceViewer that draws its annotation layers over the image. A left click selects the topmost
    ''' annotation under the mouse (Ctrl adds or removes it), a drag moves it, and a drag on a corner grip
    ''' of a selected annotation resizes it.
    ''' </summary>
    Public Class AnnotateViewer
        Inherits WorkspaceViewer

        Private Const GripSize As Integer = 7
        Private ReadOnly mAnnotations As AnnotationController
        Private ReadOnly mMagnifier As New MagnifierSettings()
        Private ReadOnly mUndoManager As New UndoSettings()
        Private mSmoothingMode As SmoothingMode = Drawing2D.SmoothingMode.Default
        Private mDragItem As AnnotationUI
        Private mDragCorner As Integer          ' -1 moves; 0..3 = top-left, top-right, bottom-right, bottom-left
        Private mDragStart As PointF
        Private mDragOrigin As RectangleF
        Private mDragged As Boolean

        Public Sub New()
            mAnnotations = New AnnotationController(Me)
        End Sub

        Public ReadOnly Property Annotations As AnnotationController
            Get
                Return mAnnotations
            End Get
        End Property

        Public Property DefaultSecurity As AnnotationLock
        Public Property DisplayProfile As Object
        Public Property OutputProfile As Object
        Public Property Selection As Object
        Public Property RotationSnapInterval As Single
        Public Property RotationSnapThreshold As Single
        Public Property ToolTip As ToolTip

        Public ReadOnly Property Magnifier As MagnifierSettings
            Get
                Return mMagnifier
            End Get
        End Property

        Public ReadOnly Property UndoManager As UndoSettings
            Get
                Return mUndoManager
            End Get
        End Property

        ''' <summary>How annotations are drawn, on screen and when burned.</summary>
        Public Property SmoothingMode As SmoothingMode
            Get
                Return mSmoothingMode
            End Get
            Set(value As SmoothingMode)
                mSmoothingMode = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Draws the layer's visible annotations into the image's pixels, at image scale.</summary>
        Public Overridable Sub Burn(layer As LayerAnnotation, image As AtalaImage)
            If layer Is Nothing Then Return
            If image Is Nothing Then Throw New ArgumentNullException("image")
            image.Draw(Sub(g As Graphics)
                           g.SmoothingMode = mSmoothingMode
                           layer.Paint(g)
                       End Sub)
            Invalidate()
        End Sub

        Protected Overrides Sub PaintOverlay(g As Graphics)
            Dim state As GraphicsState = g.Save()
            g.SmoothingMode = mSmoothingMode
            g.TranslateTransform(ImagePosition.X, ImagePosition.Y)
            g.ScaleTransform(CSng(Zoom), CSng(Zoom))
            For Each layer As LayerAnnotation In mAnnotations.Layers.ToArray()
                layer.Paint(g)
            Next
            g.Restore(state)
            For Each a As AnnotationUI In mAnnotations.SelectedAnnotations
                Dim corners() As Point = ScreenCorners(a)
                Using p As New Pen(Color.White), dash As New Pen(Color.Black) With {.DashStyle = DashStyle.Dash}
                    g.DrawPolygon(p, corners)
                    g.DrawPolygon(dash, corners)
                    For Each c As Point In corners
                        Dim grip As New Rectangle(c.X - GripSize \ 2, c.Y - GripSize \ 2, GripSize, GripSize)
                        g.FillRectangle(Brushes.White, grip)
                        g.DrawRectangle(Pens.Black, grip)
                    Next
                End Using
            Next
        End Sub

        Private Function ToImage(p As Point) As PointF
            Return New PointF(CSng((p.X - ImagePosition.X) / Zoom), CSng((p.Y - ImagePosition.Y) / Zoom))
        End Function

        ''' <summary>The corners of the annotation's bounds on screen, rotation included, clockwise from top-left.</summary>
        Private Function ScreenCorners(a As AnnotationUI) As Point()
            Dim b As RectangleF = AnnotationUI.Normalized(a.Bounds)
            Dim pts() As PointF = {b.Location, New PointF(b.Right, b.Top), New PointF(b.Right, b.Bottom), New PointF(b.Left, b.Bottom)}
            Using m As New Matrix()
                m.Translate(ImagePosition.X, ImagePosition.Y)
                m.Scale(CSng(Zoom), CSng(Zoom))
                m.RotateAt(a.Rotation, New PointF(b.X + b.Width / 2, b.Y + b.Height / 2))
                m.TransformPoints(pts)
            End Using
            Return Array.ConvertAll(Of PointF, Point)(pts, AddressOf Point.Round)
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button <> MouseButtons.Left OrElse Image Is Nothing Then Return
            mDragItem = Nothing
            For Each a As AnnotationUI In mAnnotations.SelectedAnnotations
                If a.CanResize AndAlso Not a.IsLocked Then
                    Dim corners() As Point = ScreenCorners(a)
                    For i As Integer = 0 To 3
                        If Math.Abs(corners(i).X - e.X) <= GripSize AndAlso Math.Abs(corners(i).Y - e.Y) <= GripSize Then
                            StartDrag(a, i, e.Location)
                            Return
                        End If
                    Next
                End If
            Next
            Dim hit As AnnotationUI = mAnnotations.FindAt(ToImage(e.Location), CSng(3 / Zoom))
            If hit IsNot Nothing AndAlso (ModifierKeys And Keys.Control) = Keys.Control Then
                hit.Selected = Not hit.Selected
            ElseIf hit Is Nothing OrElse Not hit.Selected Then
                mAnnotations.SelectOnly(hit)
            End If
            If hit Is Nothing Then Return
            mAnnotations.ActiveAnnotation = hit
            If hit.CanMove AndAlso hit.Selected Then StartDrag(hit, -1, e.Location)
        End Sub

        Private Sub StartDrag(a As AnnotationUI, corner As Integer, location As Point)
            mDragItem = a
            mDragCorner = corner
            mDragStart = ToImage(location)
            mDragOrigin = AnnotationUI.Normalized(a.Bounds)
            mDragged = False
            Capture = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If mDragItem Is Nothing Then Return
            Dim p As PointF = ToImage(e.Location)
            Dim dx As Single = p.X - mDragStart.X, dy As Single = p.Y - mDragStart.Y
            If dx = 0 AndAlso dy = 0 AndAlso Not mDragged Then Return
            mDragged = True
            Dim r As RectangleF = mDragOrigin
            If mDragCorner < 0 Then
                mDragItem.Location = New PointF(r.X + dx, r.Y + dy)
            Else
                Dim left As Single = r.Left, top As Single = r.Top, right As Single = r.Right, bottom As Single = r.Bottom
                If mDragCorner = 0 OrElse mDragCorner = 3 Then left += dx Else right += dx
                If mDragCorner <= 1 Then top += dy Else bottom += dy
                Dim n As RectangleF = AnnotationUI.Normalized(RectangleF.FromLTRB(left, top, right, bottom))
                mDragItem.Location = n.Location
                mDragItem.Size = n.Size
            End If
            mDragItem.RaiseDragEvent(mDragCorner >= 0, False)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            Dim item As AnnotationUI = mDragItem
            mDragItem = Nothing
            Capture = False
            If item IsNot Nothing AndAlso mDragged Then item.RaiseDragEvent(mDragCorner >= 0, True)
            MyBase.OnMouseUp(e)
        End Sub

        Public Class MagnifierSettings
            Public Property BackColor As Color = Color.White
            Public Property BorderColor As Color = Color.Black
            Public Property Size As Size = New Size(100, 100)
        End Class

        ''' <summary>
        ''' Only a level count is stored. This stub records no annotation history and offers no
        ''' undo, unlike the DotAnnotate viewer's undo manager, which can undo annotation changes.
        ''' </summary>
        Public Class UndoSettings
            Public Property Levels As Integer
        End Class
    End Class

End Namespace
