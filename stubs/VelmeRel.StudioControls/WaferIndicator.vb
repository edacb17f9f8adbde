' Stands in for the maker's Velmerel.StudioControls library: the wafer map that shows the state of
' each inspected section of a round or square wafer.
Imports System.Drawing.Drawing2D

Namespace Velmerel.StudioControls

    ''' <summary>
    ''' Square control showing a wafer split into quadrants, numbered 1 to SectionCount clockwise
    ''' from the top left. Each section is filled with its SectionFillColor; a click on a section
    ''' raises SectionMouseClick with its number.
    ''' </summary>
    Public Class WaferIndicator
        Inherits UserControl

        Public Enum ConfigurationValue
            W200mmCircle
            W300mmCircle
            Square340mm
        End Enum

        Private ReadOnly mConfiguration As ConfigurationValue
        Private ReadOnly mFill As Color()

        Public Event SectionMouseClick(ByVal sender As Object, ByVal SectionIndex As Int32)

        Public Sub New(ByVal Configuration As ConfigurationValue)
            mConfiguration = Configuration
            ReDim mFill(SectionCount)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            Reset()
            Me.Size = 200
        End Sub

        Public ReadOnly Property SectionCount As Integer
            Get
                Return 4
            End Get
        End Property

        ''' <summary>Width and height of the (square) control.</summary>
        Public Shadows Property Size As Integer
            Get
                Return ClientSize.Width
            End Get
            Set(value As Integer)
                MyBase.Size = New Drawing.Size(value, value)
            End Set
        End Property

        ''' <summary>Fill colour of section Index (1 to SectionCount).</summary>
        Public Property SectionFillColor(ByVal Index As Integer) As Color
            Get
                CheckIndex(Index)
                Return mFill(Index)
            End Get
            Set(value As Color)
                CheckIndex(Index)
                mFill(Index) = value
            End Set
        End Property

        Private Sub CheckIndex(ByVal Index As Integer)
            If Index < 1 OrElse Index > SectionCount Then Throw New ArgumentOutOfRangeException("Index", "Section must be 1 to " & SectionCount & ".")
        End Sub

        ''' <summary>Every section back to the neutral colour.</summary>
        Public Sub Reset()
            For i = 1 To SectionCount
                mFill(i) = SystemColors.Control
            Next
            Invalidate()
        End Sub

        Private ReadOnly Property WaferBounds As Rectangle
            Get
                Dim m = Math.Max(4, ClientSize.Width \ 20)
                Return New Rectangle(m, m, ClientSize.Width - 2 * m, ClientSize.Height - 2 * m)
            End Get
        End Property

        Private Function SectionRectangle(ByVal Index As Integer) As Rectangle
            Dim b = WaferBounds
            Dim w = b.Width \ 2, h = b.Height \ 2
            Select Case Index
                Case 1 : Return New Rectangle(b.Left, b.Top, w, h)
                Case 2 : Return New Rectangle(b.Left + w, b.Top, b.Width - w, h)
                Case 3 : Return New Rectangle(b.Left + w, b.Top + h, b.Width - w, b.Height - h)
                Case Else : Return New Rectangle(b.Left, b.Top + h, w, b.Height - h)
            End Select
        End Function

        Private Function Outline() As GraphicsPath
            Dim p As New GraphicsPath
            If mConfiguration = ConfigurationValue.Square340mm Then p.AddRectangle(WaferBounds) Else p.AddEllipse(WaferBounds)
            Return p
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(BackColor)
            Using shape = Outline()
                g.SetClip(shape)
                For i = 1 To SectionCount
                    Using b As New SolidBrush(mFill(i))
                        g.FillRectangle(b, SectionRectangle(i))
                    End Using
                    g.DrawRectangle(Pens.Gray, SectionRectangle(i))
                    TextRenderer.DrawText(g, i.ToString(), Font, SectionRectangle(i), ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Next
                g.ResetClip()
                g.DrawPath(Pens.Black, shape)
            End Using
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Using shape = Outline()
                If Not shape.IsVisible(e.Location) Then Return
            End Using
            For i = 1 To SectionCount
                If SectionRectangle(i).Contains(e.Location) Then
                    RaiseEvent SectionMouseClick(Me, i)
                    Return
                End If
            Next
        End Sub
    End Class

End Namespace
