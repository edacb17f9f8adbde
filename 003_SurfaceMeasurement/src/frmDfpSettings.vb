Imports VelmeRel.Controls
Imports VelmeRel.DFP
Imports VelmeRel.License
Imports VelmeRel.Utility

''' <summary>
''' DFP measurement settings: projection frame rate and colour, fringe shift direction, shape and
''' unwrapping method, the five fringe step/period pairs (index 0 is the unnumbered pair), the
''' custom live-view image and, under the internal licence, dual-phase averaging. The boxes hold
''' the ranges that ProjectorConfigurator accepts, so values set outside them are brought to the
''' nearest limit.
''' </summary>
Public Class frmDfpSettings
    Inherits OkCancelDialog

    ''' <summary>
    ''' Holds whole frames per second between the Min and Max of ProjectionFramerateRange (1 to
    ''' 200), and ProjectionFramerate reads and writes it.
    ''' </summary>
    Private nudFramerate As NumericUpDown
    Private cmbColor As ComboBox
    Private cmbShiftDirection As ComboBox
    Private cmbShape As ComboBox
    Private cmbUnwrapping As ComboBox
    Private grpFringes As GroupBox
    ''' <summary>
    ''' Five boxes, indices 0 to 4: index 0 backs FringeSteps and indices 1 to 4 back FringeSteps1
    ''' to FringeSteps4; nudPeriod is laid out the same way for the FringePeriod properties.
    ''' </summary>
    Private nudSteps(4) As NumericUpDown
    Private nudPeriod(4) As NumericUpDown
    Private txtLiveViewImageFile As TextBox
    Private btnBrowseLiveViewImageFile As Button
    Private chkDualPhaseAveraging As CheckBox
    ''' <summary>
    ''' The y of the next row. AddRow moves it down 28 per row, the fringe group and the check box
    ''' move it past themselves, and its final value sets the client height.
    ''' </summary>
    Private mTop As Integer = 16

    Public Sub New()
        Me.Text = "Measurement Settings"

        ' Rows are added top to bottom from y 16. After the five AddRow calls mTop is 16 + 5 × 28
        ' = 156.
        nudFramerate = AddRow("Projection Frame Rate (fps)", New NumericUpDown With {.Minimum = CDec(ProjectionFramerateRange.Min.val), .Maximum = CDec(ProjectionFramerateRange.Max.val)})
        cmbColor = AddRow("Projection Color", EnumCombo(GetType(DLPProjector.PatternColorEnum)))
        cmbShiftDirection = AddRow("Fringe Shift Direction", EnumCombo(GetType(DLPProjector.FringeShiftDirectionEnum)))
        cmbShape = AddRow("Fringe Shape", EnumCombo(GetType(DLPProjector.FringeShapeEnum)))
        cmbUnwrapping = AddRow("Unwrapping Method", EnumCombo(GetType(DLPProjector.UnwrappingMethodEnum)))

        ' With mTop at 156 the group starts at y 162 and, being 176 high, ends at 338.
        grpFringes = New GroupBox With {.Text = "Fringes", .Location = New Point(16, mTop + 6), .Size = New Size(338, 176)}
        grpFringes.Controls.Add(New Label With {.Text = "Steps", .AutoSize = True, .Location = New Point(100, 20)})
        grpFringes.Controls.Add(New Label With {.Text = "Period", .AutoSize = True, .Location = New Point(210, 20)})
        For i As Integer = 0 To 4
            ' Rows are 26 apart inside the group, at y 40, 66, 92, 118 and 144, so the last row
            ' still fits within the group's 176 px height.
            Dim y As Integer = 40 + i * 26
            grpFringes.Controls.Add(New Label With {.Text = "Set " & i.ToString(), .AutoSize = True, .Location = New Point(16, y + 3)})
            ' A steps value of 0 is accepted here for every set.
            nudSteps(i) = New NumericUpDown With {.Minimum = 0, .Maximum = 100, .Width = 80, .Location = New Point(100, y)}
            ' Period 0 is 1..100, periods 1 and 2 are 0..1000, periods 3 and 4 are 0..10000.
            nudPeriod(i) = New NumericUpDown With {.Minimum = If(i = 0, 1, 0), .Maximum = If(i = 0, 100, If(i < 3, 1000, 10000)), .Width = 80, .Location = New Point(210, y)}
            grpFringes.Controls.Add(nudSteps(i))
            grpFringes.Controls.Add(nudPeriod(i))
        Next
        Me.Controls.Add(grpFringes)
        ' With the group ending at 338, the following rows start at 350.
        mTop = grpFringes.Bottom + 12

        ' The text box stays 124 wide because AddRow only narrows controls wider than 154, which
        ' leaves room on the row for the browse button.
        txtLiveViewImageFile = AddRow("Live View Image File", New TextBox With {.Width = 124})
        ' The button sits 4 px right of the text box on the same top: x = 200 + 124 + 4 = 328, so
        ' it ends at 353, inside the 372 px client width.
        btnBrowseLiveViewImageFile = New Button With {.Text = "...", .Size = New Size(25, 20), .Location = New Point(txtLiveViewImageFile.Right + 4, txtLiveViewImageFile.Top)}
        AddHandler btnBrowseLiveViewImageFile.Click, AddressOf btnBrowseLiveViewImageFile_Click
        Me.Controls.Add(btnBrowseLiveViewImageFile)

        ' Placed at the mTop that AddRow left after the text box row (378).
        chkDualPhaseAveraging = New CheckBox With {.Text = "Dual Phase Averaging", .AutoSize = True, .Location = New Point(16, mTop)}
        ' The main window reads and writes this setting only under the internal licence.
        chkDualPhaseAveraging.Visible = LicenseCheck.VelmeRel_Internal_License
        Me.Controls.Add(chkDualPhaseAveraging)
        If chkDualPhaseAveraging.Visible Then mTop = chkDualPhaseAveraging.Bottom + 12

        ' The client height follows mTop, so it grows or shrinks with the rows that were laid out
        ' above.
        Me.ClientSize = New Size(372, mTop + 50)
    End Sub

    ''' <summary>
    ''' The projection frame rates allowed (fps). The exposure must be at least 5000 us, so the rate
    ''' is at most 200 fps.
    ''' </summary>
    Public Shared ReadOnly Property ProjectionFramerateRange() As MinMax_t
        Get
            ' A new MinMax_t is built on each read; the constructor uses its Min and Max to set
            ' the frame-rate box limits.
            Return New MinMax_t(1, 200, units.length.none())
        End Get
    End Property

    ''' <summary>Adds a caption at the left and the control at x = 200 on the next row.</summary>
    Private Function AddRow(Of T As Control)(ByVal Caption As String, ByVal Box As T) As T
        ' The label sits 3 px below the row top so its text lines up with the text in the box.
        Me.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Location = New Point(16, mTop + 3)})
        Box.Location = New Point(200, mTop)
        ' Wider controls are cut to 154 px so that every box ends at x 354; narrower ones keep
        ' their width.
        If Box.Width > 154 Then Box.Width = 154
        Me.Controls.Add(Box)
        ' Fixed row pitch of 28 px, whatever the height of the control.
        mTop += 28
        Return Box
    End Function

    ''' <summary>
    ''' Fills a drop-down list with the enum's own values, so the property getters can unbox
    ''' SelectedItem and the setters can select an item by assigning the enum value.
    ''' </summary>
    Private Shared Function EnumCombo(ByVal EnumType As Type) As ComboBox
        Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 154}
        ' Enum.GetValues returns the values in ascending order of their underlying numbers, so the
        ' list follows that order, not the names.
        For Each value As Object In [Enum].GetValues(EnumType)
            cmb.Items.Add(value)
        Next
        ' The first value is preselected so that a getter has something to return before its
        ' setter has run.
        cmb.SelectedIndex = 0
        Return cmb
    End Function

    ''' <summary>
    ''' Assigning a NumericUpDown Value outside Minimum..Maximum throws, so values are clamped
    ''' first: a frame rate of 250 becomes 200, and FringePeriod 0 becomes 1.
    ''' </summary>
    Private Shared Sub SetValue(ByVal Box As NumericUpDown, ByVal Value As Decimal)
        Box.Value = Math.Min(Math.Max(Value, Box.Minimum), Box.Maximum)
    End Sub

    Public Property ProjectionFramerate() As Integer
        Get
            ' The box shows no decimal places, so the value is whole and CInt does not round it.
            Return CInt(nudFramerate.Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudFramerate, value)
        End Set
    End Property

    Public Property ProjectionColor() As DLPProjector.PatternColorEnum
        Get
            ' The combo is a drop-down list that starts at index 0, so SelectedItem holds one of
            ' this enum's values.
            Return CType(cmbColor.SelectedItem, DLPProjector.PatternColorEnum)
        End Get
        Set(ByVal value As DLPProjector.PatternColorEnum)
            cmbColor.SelectedItem = value
        End Set
    End Property

    Public Property FringeShiftDirection() As DLPProjector.FringeShiftDirectionEnum
        Get
            Return CType(cmbShiftDirection.SelectedItem, DLPProjector.FringeShiftDirectionEnum)
        End Get
        Set(ByVal value As DLPProjector.FringeShiftDirectionEnum)
            cmbShiftDirection.SelectedItem = value
        End Set
    End Property

    Public Property FringeShape() As DLPProjector.FringeShapeEnum
        Get
            Return CType(cmbShape.SelectedItem, DLPProjector.FringeShapeEnum)
        End Get
        Set(ByVal value As DLPProjector.FringeShapeEnum)
            cmbShape.SelectedItem = value
        End Set
    End Property

    Public Property UnwrappingMethod() As DLPProjector.UnwrappingMethodEnum
        Get
            Return CType(cmbUnwrapping.SelectedItem, DLPProjector.UnwrappingMethodEnum)
        End Get
        Set(ByVal value As DLPProjector.UnwrappingMethodEnum)
            cmbUnwrapping.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' FringeSteps and FringePeriod use index 0, the unnumbered pair; the numbered properties use
    ''' the matching index.
    ''' </summary>
    Public Property FringeSteps() As Integer
        Get
            Return CInt(nudSteps(0).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudSteps(0), value)
        End Set
    End Property

    Public Property FringeSteps1() As Integer
        Get
            Return CInt(nudSteps(1).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudSteps(1), value)
        End Set
    End Property

    Public Property FringeSteps2() As Integer
        Get
            Return CInt(nudSteps(2).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudSteps(2), value)
        End Set
    End Property

    Public Property FringeSteps3() As Integer
        Get
            Return CInt(nudSteps(3).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudSteps(3), value)
        End Set
    End Property

    Public Property FringeSteps4() As Integer
        Get
            Return CInt(nudSteps(4).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudSteps(4), value)
        End Set
    End Property

    ''' <summary>
    ''' Period 0 is the only period with a minimum of 1: setting 0 yields 1, and setting 500 yields
    ''' 100.
    ''' </summary>
    Public Property FringePeriod() As Integer
        Get
            Return CInt(nudPeriod(0).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudPeriod(0), value)
        End Set
    End Property

    Public Property FringePeriod1() As Integer
        Get
            Return CInt(nudPeriod(1).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudPeriod(1), value)
        End Set
    End Property

    Public Property FringePeriod2() As Integer
        Get
            Return CInt(nudPeriod(2).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudPeriod(2), value)
        End Set
    End Property

    ''' <summary>
    ''' Periods 3 and 4 accept up to 10000: setting 20000 yields 10000.
    ''' </summary>
    Public Property FringePeriod3() As Integer
        Get
            Return CInt(nudPeriod(3).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudPeriod(3), value)
        End Set
    End Property

    Public Property FringePeriod4() As Integer
        Get
            Return CInt(nudPeriod(4).Value)
        End Get
        Set(ByVal value As Integer)
            SetValue(nudPeriod(4), value)
        End Set
    End Property

    ''' <summary>The image the projector shows during live view; blank for the default pattern.</summary>
    Public Property LiveViewImageFile() As String
        Get
            ' Trimmed, so an entry made only of spaces reads back as an empty string.
            Return txtLiveViewImageFile.Text.Trim()
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given; trimming happens only when the value is read.
            txtLiveViewImageFile.Text = value
        End Set
    End Property

    Public Property DualPhaseAveraging() As Boolean
        Get
            ' The check state is kept and returned even when the box is hidden because the
            ' internal licence is missing.
            Return chkDualPhaseAveraging.Checked
        End Get
        Set(ByVal value As Boolean)
            chkDualPhaseAveraging.Checked = value
        End Set
    End Property

    Private Sub btnBrowseLiveViewImageFile_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New OpenFileDialog
            dialog.Title = "Select the live view image"
            dialog.Filter = "Image Files (*.bmp;*.png;*.jpg;*.tif)|*.bmp;*.png;*.jpg;*.jpeg;*.tif;*.tiff|All Files (*.*)|*.*"
            ' The dialog opens on the current file only when that file exists; otherwise it opens
            ' with its own defaults.
            If IO.File.Exists(LiveViewImageFile) Then dialog.FileName = LiveViewImageFile
            ' On Cancel the text box keeps its previous text.
            If dialog.ShowDialog(Me) = DialogResult.OK Then LiveViewImageFile = dialog.FileName
        End Using
    End Sub

End Class
