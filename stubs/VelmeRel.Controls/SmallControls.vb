' Stands in for the maker's VelmeRel.Controls library: small WinForms controls (indicator label,
' glowing button, progress bar with text, numeric text box, group box with a check box).
Imports System.Globalization

Namespace VelmeRel.Controls

    ''' <summary>
    ''' Label that paints in its own colours even while it or its parent is disabled, so it can
    ''' announce work on a disabled form. It can draw a progress bar along its bottom edge.
    ''' </summary>
    Public Class AlwaysEnabledLabel
        Inherits Label

        Private mProgressMinimum As Integer = 0
        Private mProgressMaximum As Integer = 100
        Private mProgressValue As Integer
        Private mShowProgress As Boolean

        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
            BackColor = SystemColors.Info
            ForeColor = SystemColors.InfoText
        End Sub

        Public Sub SetProgressRange(ByVal Minimum As Integer, ByVal Maximum As Integer)
            If Maximum < Minimum Then Throw New ArgumentOutOfRangeException("Maximum", "Maximum cannot be less than Minimum.")
            mProgressMinimum = Minimum
            mProgressMaximum = Maximum
            mProgressValue = Math.Min(Math.Max(mProgressValue, Minimum), Maximum)
            Invalidate()
        End Sub

        Public Property ProgressValue As Integer
            Get
                Return mProgressValue
            End Get
            Set(value As Integer)
                mProgressValue = Math.Min(Math.Max(value, mProgressMinimum), mProgressMaximum)
                Invalidate()
            End Set
        End Property

        Public Property ShowProgress As Boolean
            Get
                Return mShowProgress
            End Get
            Set(value As Boolean)
                mShowProgress = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Using b As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(b, ClientRectangle)
            End Using
            Dim textArea = New Rectangle(Padding.Left, Padding.Top, ClientSize.Width - Padding.Horizontal, ClientSize.Height - Padding.Vertical)
            TextRenderer.DrawText(e.Graphics, Text, Font, textArea, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            If mShowProgress AndAlso mProgressMaximum > mProgressMinimum Then
                Dim h = Math.Max(3, Padding.Bottom - 2)
                Dim w = CInt((ClientSize.Width - 4) * (mProgressValue - mProgressMinimum) / (mProgressMaximum - mProgressMinimum))
                e.Graphics.FillRectangle(Brushes.SteelBlue, 2, ClientSize.Height - h - 1, w, h)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Button that draws a pulsing highlight while GlowEnabled, to draw the operator's eye.
    ''' </summary>
    Public Class GlowingButton
        Inherits Button

        Public Enum GlowStyleValue
            pulse
            grow
        End Enum

        Private WithEvents mTimer As New Timer With {.Interval = 50}
        Private mStart As DateTime
        Private mGlowEnabled As Boolean

        Public Property glowCycleTime As Integer = 1000
        Public Property GlowStyle As GlowStyleValue = GlowStyleValue.pulse
        Public Property GlowColor As Color = Color.Gold

        Public Property GlowEnabled As Boolean
            Get
                Return mGlowEnabled
            End Get
            Set(value As Boolean)
                mGlowEnabled = value
                mStart = DateTime.Now
                mTimer.Enabled = value
                Invalidate()
            End Set
        End Property

        Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            Invalidate()
        End Sub

        ''' <summary>0 at the start and end of a cycle, 1 half way.</summary>
        Private ReadOnly Property GlowLevel As Double
            Get
                Dim cycle = Math.Max(100, glowCycleTime)
                Dim t = (DateTime.Now - mStart).TotalMilliseconds Mod cycle
                Return Math.Sin(Math.PI * t / cycle)
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not mGlowEnabled Then Return
            Dim level = GlowLevel
            Select Case GlowStyle
                Case GlowStyleValue.grow
                    Dim penWidth = CSng(1 + level * Math.Min(Width, Height) / 6)
                    Using p As New Pen(GlowColor, penWidth)
                        e.Graphics.DrawRectangle(p, penWidth / 2, penWidth / 2, Width - penWidth, Height - penWidth)
                    End Using
                Case Else
                    Using b As New SolidBrush(Color.FromArgb(CInt(level * 120), GlowColor))
                        e.Graphics.FillRectangle(b, ClientRectangle)
                    End Using
            End Select
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then mTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Progress bar that writes its Text, and optionally its value, over the bar.
    ''' </summary>
    Public Class AdvancedProgressBar
        Inherits Control

        Public Enum ValueDisplayFormatValue
            None
            Percentage
            Value
        End Enum

        Private mMinimum As Integer = 0
        Private mMaximum As Integer = 100
        Private mValue As Integer
        Private mValueDisplayFormat As ValueDisplayFormatValue = ValueDisplayFormatValue.Percentage
        Private mValueVisible As Boolean = True
        Private mValuePrefix As String = String.Empty
        Private mValueSuffix As String = String.Empty

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            Size = New Size(200, 23)
        End Sub

        Public Property Minimum As Integer
            Get
                Return mMinimum
            End Get
            Set(value As Integer)
                mMinimum = value
                If mMaximum < value Then mMaximum = value
                If mValue < value Then mValue = value
                Invalidate()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return mMaximum
            End Get
            Set(value As Integer)
                mMaximum = value
                If mMinimum > value Then mMinimum = value
                If mValue > value Then mValue = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Like ProgressBar.Value, a value outside Minimum..Maximum throws.</summary>
        Public Property Value As Integer
            Get
                Return mValue
            End Get
            Set(value As Integer)
                If value < mMinimum OrElse value > mMaximum Then
                    Throw New ArgumentOutOfRangeException("Value", "Value must be between Minimum (" & mMinimum & ") and Maximum (" & mMaximum & ").")
                End If
                mValue = value
                Invalidate()
                Update()
            End Set
        End Property

        Public Property ValueDisplayFormat As ValueDisplayFormatValue
            Get
                Return mValueDisplayFormat
            End Get
            Set(value As ValueDisplayFormatValue)
                mValueDisplayFormat = value
                Invalidate()
            End Set
        End Property

        Public Property ValueVisible As Boolean
            Get
                Return mValueVisible
            End Get
            Set(value As Boolean)
                mValueVisible = value
                Invalidate()
            End Set
        End Property

        Public Property ValuePrefix As String
            Get
                Return mValuePrefix
            End Get
            Set(value As String)
                mValuePrefix = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        Public Property ValueSuffix As String
            Get
                Return mValueSuffix
            End Get
            Set(value As String)
                mValueSuffix = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        ''' <summary>The text drawn over the bar: Text, then the value in the chosen format.</summary>
        Public ReadOnly Property DisplayText As String
            Get
                Dim valueText As String = String.Empty
                If mValueVisible Then
                    Select Case mValueDisplayFormat
                        Case ValueDisplayFormatValue.Percentage
                            Dim range = mMaximum - mMinimum
                            valueText = If(range = 0, 0, CInt(100.0 * (mValue - mMinimum) / range)) & "%"
                        Case ValueDisplayFormatValue.Value
                            valueText = mValue.ToString()
                    End Select
                    If valueText.Length > 0 Then valueText = mValuePrefix & valueText & mValueSuffix
                End If
                Return String.Join(" ", {Text, valueText}.Where(Function(s) Not String.IsNullOrEmpty(s)))
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(SystemColors.Control)
            Dim range = mMaximum - mMinimum
            Dim fill = If(range = 0, 0, CInt((ClientSize.Width - 2) * (mValue - mMinimum) / range))
            g.FillRectangle(Brushes.LimeGreen, 1, 1, fill, ClientSize.Height - 2)
            g.DrawRectangle(SystemPens.ControlDark, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            TextRenderer.DrawText(g, DisplayText, Font, ClientRectangle, SystemColors.ControlText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

    ''' <summary>
    ''' Text box that holds one number between Minimum and Maximum, shown with DecimalPlaces
    ''' decimals. Typed text is checked and limited when the box is left or Enter is pressed.
    ''' </summary>
    Public Class NumericTextbox
        Inherits TextBox

        Private mMinimum As Single = 0
        Private mMaximum As Single = 100
        Private mValue As Single
        Private mDecimalPlaces As Integer

        Public Sub New()
            TextAlign = HorizontalAlignment.Right
            ShowValue()
        End Sub

        Public Property DecimalPlaces As Integer
            Get
                Return mDecimalPlaces
            End Get
            Set(value As Integer)
                mDecimalPlaces = Math.Max(0, value)
                ShowValue()
            End Set
        End Property

        Public Property Minimum As Single
            Get
                Return mMinimum
            End Get
            Set(value As Single)
                mMinimum = value
                If mMaximum < value Then mMaximum = value
                Me.Value = mValue
            End Set
        End Property

        Public Property Maximum As Single
            Get
                Return mMaximum
            End Get
            Set(value As Single)
                mMaximum = value
                If mMinimum > value Then mMinimum = value
                Me.Value = mValue
            End Set
        End Property

        Public Property Value As Single
            Get
                Commit()
                Return mValue
            End Get
            Set(value As Single)
                mValue = CSng(Math.Round(Math.Min(Math.Max(value, mMinimum), mMaximum), mDecimalPlaces))
                ShowValue()
            End Set
        End Property

        Private Sub ShowValue()
            Text = mValue.ToString("F" & mDecimalPlaces, CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>Takes the typed number (limited to the range); text that is no number is undone.</summary>
        Private Sub Commit()
            Dim typed As Single
            If Single.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, typed) Then
                Value = typed
            Else
                ShowValue()
            End If
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            Dim sep = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "-"c OrElse e.KeyChar.ToString() = sep) Then
                e.Handled = True
            End If
            MyBase.OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then Commit()
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            Commit()
            MyBase.OnLeave(e)
        End Sub
    End Class

    ''' <summary>
    ''' Group box whose caption is a check box; the other controls in it are enabled only while it
    ''' is checked. CheckboxClick is raised when the user clicks the box, not when code sets Checked.
    ''' </summary>
    Public Class CheckedGroupBox
        Inherits GroupBox

        Private WithEvents mCheckBox As CheckBox

        Public Event CheckboxClick(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            mCheckBox = New CheckBox With {.AutoSize = True, .Location = New Point(8, -1), .Checked = False}
            Controls.Add(mCheckBox)
        End Sub

        Public Property CheckboxText As String
            Get
                Return mCheckBox.Text
            End Get
            Set(value As String)
                mCheckBox.Text = value
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return mCheckBox.Checked
            End Get
            Set(value As Boolean)
                mCheckBox.Checked = value
            End Set
        End Property

        Private Sub mCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles mCheckBox.CheckedChanged
            UpdateChildren()
        End Sub

        Private Sub mCheckBox_Click(sender As Object, e As EventArgs) Handles mCheckBox.Click
            RaiseEvent CheckboxClick(Me, e)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            UpdateChildren()
        End Sub

        Private Sub UpdateChildren()
            For Each c As Control In Controls
                If c IsNot mCheckBox Then c.Enabled = mCheckBox.Checked
            Next
        End Sub
    End Class

End Namespace
