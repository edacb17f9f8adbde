Imports VelmeRel.Controls
Imports VelmeRel.Utility

''' <summary>
''' Sets the lateral resolution (the length of one camera pixel) from a feature of known width:
''' its width in pixels, suggested from the selected region, and its real width. Clearing
''' "Specify" leaves the resolution unspecified (LresEnabled False).
''' </summary>
Public Class frmLateralResolution
    Inherits OkCancelDialog

    ''' <summary>
    ''' The lateral resolution: the width and height of one pixel with their length unit.
    ''' </summary>
    Public Class LateralResolution
        ''' <summary>
        ''' Stays Nothing when no resolution is given; ToString then reports "Unspecified" instead
        ''' of a value.
        ''' </summary>
        Private mValue As SizeF_w_length

        Public Sub New(ByVal Value As SizeF_w_length)
            ' A Nothing argument leaves mValue Nothing, so the instance stands for an unspecified
            ' resolution.
            If Value IsNot Nothing Then mValue = New SizeF_w_length(Value)
        End Sub

        ''' <summary>Square pixels: Pixels pixels span Length.</summary>
        Public Sub New(ByVal Pixels As Integer, ByVal Length As Single_w_length)
            If Pixels < 1 Then Throw New ArgumentOutOfRangeException("Pixels", "The pixel count must be at least 1.")
            ' Single divided by Integer gives the length of one pixel; for example 5 mm across 100
            ' pixels gives 0.05 mm per pixel, used for both width and height.
            Dim perPixel As Single = Length.val / Pixels
            mValue = New SizeF_w_length(perPixel, perPixel, Length.unit)
        End Sub

        Public ReadOnly Property Value() As SizeF_w_length
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>For example "0.05 mm/pixel", or "0.05 x 0.06 mm/pixel" when width and height differ.</summary>
        Public Overrides Function ToString() As String
            If mValue Is Nothing Then Return "Unspecified"
            ' G5 keeps at most five significant digits, so 0.0500 prints as 0.05.
            Dim text As String = mValue.val.Width.ToString("G5")
            If mValue.val.Height <> mValue.val.Width Then text &= " x " & mValue.val.Height.ToString("G5")
            Return text & " " & mValue.unit.abbr & "/pixel"
        End Function
    End Class

    Private chkSpecify As CheckBox
    Private lblSuggestion As Label
    Private nudPixels As NumericUpDown
    Private nudLength As NumericUpDown
    Private cmbUnit As ComboBox
    Private lblResult As Label
    ''' <summary>
    ''' Read only by ShowDialog, so SuggestedSize and SuggestedSizeDescription must be set before
    ''' each showing to take effect.
    ''' </summary>
    Private mSuggestedSize As Size
    Private mSuggestedSizeDescription As String

    Public Sub New()
        Me.Text = "Lateral Resolution"
        Me.ClientSize = New Size(380, 200)

        chkSpecify = New CheckBox With {.Text = "Specify the lateral resolution", .AutoSize = True, .Location = New Point(16, 14)}
        AddHandler chkSpecify.CheckedChanged, AddressOf Inputs_Changed
        Me.Controls.Add(chkSpecify)

        lblSuggestion = New Label With {.AutoSize = True, .Location = New Point(16, 42)}
        Me.Controls.Add(lblSuggestion)

        Me.Controls.Add(New Label With {.Text = "Feature width (pixels)", .AutoSize = True, .Location = New Point(16, 71)})
        ' A minimum of 1 matches the pixel check in the LateralResolution constructor, so LRes
        ' never throws over the pixel count.
        nudPixels = New NumericUpDown With {.Location = New Point(170, 68), .Width = 90, .Minimum = 1, .Maximum = 100000, .Value = 100}
        AddHandler nudPixels.ValueChanged, AddressOf Inputs_Changed
        Me.Controls.Add(nudPixels)

        Me.Controls.Add(New Label With {.Text = "Feature width", .AutoSize = True, .Location = New Point(16, 101)})
        ' Zero is allowed here, but Inputs_Changed and OK_Button_Click treat zero as a width not
        ' yet entered.
        nudLength = New NumericUpDown With {.Location = New Point(170, 98), .Width = 90, .DecimalPlaces = 4, .Minimum = 0, .Maximum = 100000}
        AddHandler nudLength.ValueChanged, AddressOf Inputs_Changed
        Me.Controls.Add(nudLength)
        cmbUnit = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(266, 98), .Width = 96}
        ' The items are unit objects, not strings, so ShowDialog can find the stored unit with
        ' IndexOf and LRes can cast SelectedItem back to units.length.
        cmbUnit.Items.AddRange(New Object() {units.length.millimeter(), units.length.micron(), units.length.mil(), units.length.inch()})
        cmbUnit.SelectedIndex = 0
        AddHandler cmbUnit.SelectedIndexChanged, AddressOf Inputs_Changed
        Me.Controls.Add(cmbUnit)

        lblResult = New Label With {.AutoSize = True, .Location = New Point(16, 132)}
        Me.Controls.Add(lblResult)
    End Sub

    Public Property SuggestedSize() As Size
        Get
            Return mSuggestedSize
        End Get
        Set(ByVal value As Size)
            mSuggestedSize = value
        End Set
    End Property

    ''' <summary>What the suggested size is the size of (a region's name ...); Nothing for no suggestion.</summary>
    Public Property SuggestedSizeDescription() As String
        Get
            Return mSuggestedSizeDescription
        End Get
        Set(ByVal value As String)
            mSuggestedSizeDescription = value
        End Set
    End Property

    Public ReadOnly Property LresEnabled() As Boolean
        Get
            Return chkSpecify.Checked
        End Get
    End Property

    Public ReadOnly Property LRes() As LateralResolution
        Get
            ' Builds a new instance from the current control values on every read; a zero width
            ' here gives a zero resolution.
            Return New LateralResolution(CInt(nudPixels.Value), New Single_w_length(CSng(nudLength.Value), CType(cmbUnit.SelectedItem, units.length)))
        End Get
    End Property

    ''' <summary>
    ''' Each showing starts from the stored resolution and the suggestion set for it. This hides
    ''' ShowDialog rather than overriding it, like the other dialogs of the program.
    ''' </summary>
    Public Overloads Function ShowDialog() As DialogResult
        Dim current As LateralResolution = UserConfiguration.Singleton.LateralResolution
        ' A suggestion needs both a description and a positive width; the height is only
        ' displayed.
        If mSuggestedSizeDescription IsNot Nothing AndAlso mSuggestedSize.Width > 0 Then
            lblSuggestion.Text = "Suggested: " & mSuggestedSizeDescription & " (" & mSuggestedSize.Width & " x " & mSuggestedSize.Height & " pixels)"
            ' Clamped because setting a NumericUpDown value above its Maximum would throw; a
            ' 150000-pixel width becomes 100000.
            nudPixels.Value = Math.Min(mSuggestedSize.Width, nudPixels.Maximum)
        Else
            lblSuggestion.Text = "No region selected: enter the width of a known feature."
        End If
        ' Setting Checked raises Inputs_Changed only when the value changes, so the explicit call
        ' below is still needed.
        chkSpecify.Checked = current IsNot Nothing AndAlso current.Value IsNot Nothing
        If chkSpecify.Checked Then
            ' When the stored unit is not in the list, IndexOf gives -1 and the current selection
            ' is kept; val_as then converts the stored value into that unit.
            Dim index As Integer = cmbUnit.Items.IndexOf(current.Value.unit)
            If index >= 0 Then cmbUnit.SelectedIndex = index
            Dim unit As units.length = CType(cmbUnit.SelectedItem, units.length)
            ' The feature width is the stored per-pixel width times the current pixel count. For
            ' example, 0.05 mm/pixel with 200 pixels gives 10 mm. The clamp avoids an out-of-range
            ' exception.
            nudLength.Value = CDec(Math.Min(current.Value.val_as(unit).Width * nudPixels.Value, nudLength.Maximum))
        End If
        ' Refreshes the enabled state and the result label even when nothing changed above.
        Inputs_Changed(Nothing, EventArgs.Empty)
        Return MyBase.ShowDialog()
    End Function

    Private Sub Inputs_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' All three inputs follow the checkbox, so an unspecified resolution cannot be edited.
        nudPixels.Enabled = chkSpecify.Checked
        nudLength.Enabled = chkSpecify.Checked
        cmbUnit.Enabled = chkSpecify.Checked
        ' A zero width shows "Unspecified" rather than a zero resolution from LRes.
        If chkSpecify.Checked AndAlso nudLength.Value > 0 Then
            lblResult.Text = "Lateral resolution: " & LRes.ToString()
        Else
            lblResult.Text = "Lateral resolution: Unspecified"
        End If
    End Sub

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only a checked dialog with a zero width is rejected. When unchecked, the inputs are
        ' ignored, and callers read LresEnabled.
        If chkSpecify.Checked AndAlso nudLength.Value <= 0 Then
            MessageBox.Show("Enter the feature's width.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            nudLength.Focus()
            Return
        End If
        ' Reached only with valid input, so the base handler never sees a zero width while the
        ' checkbox is checked.
        MyBase.OK_Button_Click(sender, e)
    End Sub

End Class
