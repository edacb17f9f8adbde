' Stand-in for Atalasoft DotImage's viewer controls (Atalasoft.Imaging.WinControls): not served by any registry.
' Scrollport scrolls, Viewport zooms and ImageViewer paints an AtalaImage; WorkspaceViewer owns its image.
Imports System.Drawing.Drawing2D

Namespace Atalasoft.Imaging.WinControls

    Public Enum AutoZoomMode
        None
        BestFit
        BestFitShrinkOnly
        FitAlways
    End Enum

    Public Enum ScrollBarVisibility
        Automatic
        Both
        Never
        None = Never
    End Enum

    Public Enum AntialiasDisplayMode
        None
        ScaleToGray
    End Enum

    Public Class ScrollEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A control that shows content of ScrollSize. ScrollPosition is where the content's top-left corner
    ''' lies in the view: zero or negative while the content is larger than the view.
    ''' </summary>
    Public Class Scrollport
        Inherits Control

        Private ReadOnly mHBar As New HScrollBar()
        Private ReadOnly mVBar As New VScrollBar()
        Private mShowH, mShowV, mCentered, mUpdating As Boolean
        Private mPosition As Point
        Private mViewSize As Size
        Private mScrollBarStyle As ScrollBarVisibility = ScrollBarVisibility.Automatic

        ''' <summary>Raised whenever ScrollPosition changes.</summary>
        Public Event ScrollChanged(sender As Object, e As ScrollEventArgs)
        ''' <summary>Raised while the user moves a scroll bar.</summary>
        Public Event Scrolling(sender As Object, e As ScrollEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            mHBar.Visible = False
            mVBar.Visible = False
            mHBar.TabStop = False
            mVBar.TabStop = False
            AddHandler mHBar.ValueChanged, AddressOf ScrollBar_ValueChanged
            AddHandler mVBar.ValueChanged, AddressOf ScrollBar_ValueChanged
            Controls.Add(mHBar)
            Controls.Add(mVBar)
        End Sub

        ''' <summary>The size of the content at its current scale.</summary>
        Public Overridable ReadOnly Property ScrollSize As Size
            Get
                Return Drawing.Size.Empty
            End Get
        End Property

        Public Overridable Property ScrollPosition As Point
            Get
                Return mPosition
            End Get
            Set(value As Point)
                Dim p As Point = Clamp(value)
                If p = mPosition Then Return
                mPosition = p
                UpdateScrollport()
                RaiseEvent ScrollChanged(Me, New ScrollEventArgs())
            End Set
        End Property

        ''' <summary>Content smaller than the view is centred in it.</summary>
        Public Property Centered As Boolean
            Get
                Return mCentered
            End Get
            Set(value As Boolean)
                mCentered = value
                UpdateScrollport()
            End Set
        End Property

        Public Property ScrollBarStyle As ScrollBarVisibility
            Get
                Return mScrollBarStyle
            End Get
            Set(value As ScrollBarVisibility)
                mScrollBarStyle = value
                UpdateScrollport()
            End Set
        End Property

        Public ReadOnly Property HorizontalScrollbarVisible As Boolean
            Get
                Return mShowH
            End Get
        End Property

        Public ReadOnly Property VerticalScrollbarVisible As Boolean
            Get
                Return mShowV
            End Get
        End Property

        ''' <summary>The view: the client area less the scroll bars shown.</summary>
        Public Overrides ReadOnly Property DisplayRectangle As Rectangle
            Get
                Return New Rectangle(Point.Empty, If(mViewSize.IsEmpty, ClientSize, mViewSize))
            End Get
        End Property

        Private Function Clamp(p As Point) As Point
            Dim content As Size = ScrollSize
            Dim view As Size = DisplayRectangle.Size
            Return New Point(ClampAxis(p.X, content.Width, view.Width), ClampAxis(p.Y, content.Height, view.Height))
        End Function

        Private Function ClampAxis(value As Integer, content As Integer, view As Integer) As Integer
            If content > view Then Return Math.Min(0, Math.Max(view - content, value))
            If mCentered Then Return (view - content) \ 2
            Return Math.Max(0, Math.Min(view - content, value))
        End Function

        ''' <summary>Lays out the scroll bars for the current ScrollSize, keeps ScrollPosition in range, repaints.</summary>
        Protected Sub UpdateScrollport()
            If mUpdating Then Return
            Dim content As Size = ScrollSize
            Dim client As Size = ClientSize
            mShowH = False
            mShowV = False
            Select Case mScrollBarStyle
                Case ScrollBarVisibility.Both
                    mShowH = True
                    mShowV = True
                Case ScrollBarVisibility.Automatic
                    mShowH = content.Width > client.Width
                    mShowV = content.Height > client.Height - If(mShowH, mHBar.Height, 0)
                    mShowH = content.Width > client.Width - If(mShowV, mVBar.Width, 0)
            End Select
            Dim oldView As Size = mViewSize
            mViewSize = New Size(Math.Max(1, client.Width - If(mShowV, mVBar.Width, 0)), Math.Max(1, client.Height - If(mShowH, mHBar.Height, 0)))
            mPosition = Clamp(mPosition)
            mUpdating = True
            Try
                SetBar(mHBar, mShowH, content.Width, mViewSize.Width, -mPosition.X)
                SetBar(mVBar, mShowV, content.Height, mViewSize.Height, -mPosition.Y)
                mHBar.SetBounds(0, mViewSize.Height, mViewSize.Width, mHBar.Height)
                mVBar.SetBounds(mViewSize.Width, 0, mVBar.Width, mViewSize.Height)
            Finally
                mUpdating = False
            End Try
            If mViewSize <> oldView Then PerformLayout()
            Invalidate()
        End Sub

        Private Shared Sub SetBar(bar As ScrollBar, show As Boolean, content As Integer, view As Integer, value As Integer)
            bar.Visible = show
            bar.Enabled = content > view
            bar.Minimum = 0
            bar.Maximum = Math.Max(0, content - 1)
            bar.LargeChange = Math.Max(1, view)
            bar.SmallChange = Math.Max(1, view \ 10)
            bar.Value = Math.Max(0, Math.Min(bar.Maximum, value))
        End Sub

        Private Sub ScrollBar_ValueChanged(sender As Object, e As EventArgs)
            If mUpdating Then Return
            mPosition = Clamp(New Point(If(mShowH, -mHBar.Value, mPosition.X), If(mShowV, -mVBar.Value, mPosition.Y)))
            Invalidate()
            RaiseEvent Scrolling(Me, New ScrollEventArgs())
            RaiseEvent ScrollChanged(Me, New ScrollEventArgs())
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            UpdateScrollport()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If CanFocus AndAlso Not Focused Then Focus()
            MyBase.OnMouseDown(e)
        End Sub
    End Class

    ''' <summary>A Scrollport whose content (ContentSize) is shown at Zoom, set directly or by AutoZoom.</summary>
    Public Class Viewport
        Inherits Scrollport

        Private mZoom As Double = 1.0
        Private mAutoZoom As AutoZoomMode = AutoZoomMode.None

        Public Event ZoomChanged As EventHandler

        ''' <summary>The unscaled size of the content.</summary>
        Protected Overridable ReadOnly Property ContentSize As Size
            Get
                Return Drawing.Size.Empty
            End Get
        End Property

        Public Overrides ReadOnly Property ScrollSize As Size
            Get
                Dim c As Size = ContentSize
                Return New Size(CInt(Math.Round(c.Width * mZoom)), CInt(Math.Round(c.Height * mZoom)))
            End Get
        End Property

        ''' <summary>The scale factor; setting it ends any AutoZoom. ScrollPosition keeps its value where it can.</summary>
        Public Overridable Property Zoom As Double
            Get
                Return mZoom
            End Get
            Set(value As Double)
                mAutoZoom = AutoZoomMode.None
                SetZoom(value)
            End Set
        End Property

        Public Overridable Property AutoZoom As AutoZoomMode
            Get
                Return mAutoZoom
            End Get
            Set(value As AutoZoomMode)
                mAutoZoom = value
                ApplyAutoZoom()
            End Set
        End Property

        ''' <summary>Where the content's top-left corner is drawn, in client coordinates.</summary>
        Public ReadOnly Property ImagePosition As Point
            Get
                Return ScrollPosition
            End Get
        End Property

        Private Sub SetZoom(value As Double)
            If Not (value > 0) OrElse Double.IsInfinity(value) Then Throw New ArgumentOutOfRangeException("Zoom", "Zoom must be positive.")
            If value = mZoom Then
                UpdateScrollport()
                Return
            End If
            mZoom = value
            UpdateScrollport()
            RaiseEvent ZoomChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>BestFit and FitAlways fit the content into the client area; BestFitShrinkOnly never enlarges.</summary>
        Protected Sub ApplyAutoZoom()
            Dim c As Size = ContentSize
            If mAutoZoom <> AutoZoomMode.None AndAlso c.Width > 0 AndAlso c.Height > 0 AndAlso ClientSize.Width > 0 AndAlso ClientSize.Height > 0 Then
                Dim fit As Double = Math.Min(ClientSize.Width / c.Width, ClientSize.Height / c.Height)
                If mAutoZoom = AutoZoomMode.BestFitShrinkOnly Then fit = Math.Min(fit, 1.0)
                SetZoom(fit)
            Else
                UpdateScrollport()
            End If
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ApplyAutoZoom()
        End Sub
    End Class

    ''' <summary>Paints Image at Zoom and ImagePosition over BackColor.</summary>
    Public Class ImageViewer
        Inherits Viewport

        Private mImage As AtalaImage
        Private mAntialiasDisplay As AntialiasDisplayMode = AntialiasDisplayMode.None

        Public Overridable Property Image As AtalaImage
            Get
                Return mImage
            End Get
            Set(value As AtalaImage)
                mImage = value
                ApplyAutoZoom()
                Invalidate()
            End Set
        End Property

        ''' <summary>ScaleToGray smooths an image shown below its own size; None shows pixels as they are.</summary>
        Public Property AntialiasDisplay As AntialiasDisplayMode
            Get
                Return mAntialiasDisplay
            End Get
            Set(value As AntialiasDisplayMode)
                mAntialiasDisplay = value
                Invalidate()
            End Set
        End Property

        Protected Overrides ReadOnly Property ContentSize As Size
            Get
                If mImage Is Nothing OrElse mImage.IsDisposed Then Return Drawing.Size.Empty
                Return mImage.Size
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            Dim bmp As Bitmap = If(mImage Is Nothing, Nothing, mImage.DisplayBitmap())
            If bmp IsNot Nothing Then
                Dim state As GraphicsState = g.Save()
                g.SetClip(DisplayRectangle)
                g.InterpolationMode = If(mAntialiasDisplay = AntialiasDisplayMode.ScaleToGray AndAlso Zoom < 1, InterpolationMode.HighQualityBilinear, InterpolationMode.NearestNeighbor)
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.DrawImage(bmp, New Rectangle(ImagePosition, ScrollSize), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
                PaintOverlay(g)
                g.Restore(state)
            End If
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>Drawn over the image, clipped to the view; nothing here.</summary>
        Protected Overridable Sub PaintOverlay(g As Graphics)
        End Sub
    End Class

    ''' <summary>An ImageViewer that, with AutoDispose (the default), disposes the image it replaces.</summary>
    Public Class WorkspaceViewer
        Inherits ImageViewer

        Private mAutoDispose As Boolean = True

        Public Property AutoDispose As Boolean
            Get
                Return mAutoDispose
            End Get
            Set(value As Boolean)
                mAutoDispose = value
            End Set
        End Property

        Public Overrides Property Image As AtalaImage
            Get
                Return MyBase.Image
            End Get
            Set(value As AtalaImage)
                Dim old As AtalaImage = MyBase.Image
                MyBase.Image = value
                If mAutoDispose AndAlso old IsNot Nothing AndAlso old IsNot value Then old.Dispose()
            End Set
        End Property
    End Class

End Namespace
