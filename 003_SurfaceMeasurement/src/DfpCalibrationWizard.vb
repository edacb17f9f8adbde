' Two wizard panels for the DFP calibration. Setup1 reads calibration settings from its controls
' and exposes them as typed values, with lengths in millimetres. Its XyCalibrationTargets setter
' picks one of two layouts: a combo box of fully defined targets, or spacing, column and row
' editors for a single user-defined target. CalibrationTarget reads mXyCalibrationTargets and the
' combo index, so the target list must be set before that property is read or written. Dispose
' detaches Setup1's handlers, and NumericUpDown2 puts back the last good text when a typed entry
' is invalid. Setup2 declares the events and controls for gain, exposure, zoom, settle time and
' alignment grid offset.
Option Explicit On

Imports VelmeRel.Algorithms
Imports VelmeRel.Controls.VB
Imports VelmeRel.Graphing.OpenGL.VB
Imports VelmeRel.Utility

Partial Public Class DfpCalibration
    Implements IDisposable
    Partial Public Class Setup1
        Inherits WizardPanel

        ''' <summary>
        ''' Fractional fixes Order at 2; only Polynomial reads the order control.
        ''' </summary>
        Enum CalibrationMethodValue
            Fractional
            Polynomial
        End Enum

        ''' <summary>
        ''' The getter builds a new millimetre length from the control on each read. The setter
        ''' converts any unit to millimetres first, so 1 cm is stored as 10. A value outside the
        ''' control's Minimum..Maximum makes NumericUpDown throw.
        ''' </summary>
        Public Property UserDefinedFovWidth As Single_w_length
            Get
                Return New Single_w_length(Convert.ToSingle(nudFovWidth.Value), units.length.millimeter)
            End Get
            Set(value As Single_w_length)
                If value Is Nothing Then Throw New Exception("'UserDefinedFov' cannot be null.")

                Dim valueFloat As Single = value.val_as(units.length.millimeter)

                If valueFloat <= 0 Then Throw New Exception("'UserDefinedFovWidth' must be greater than zero.")

                nudFovWidth.Value = valueFloat
            End Set
        End Property

        ''' <summary>
        ''' The checks run only when XY calibration is not selected. The offending control gets
        ''' focus before the throw, so the user lands on the field to fix. For example, 19 Mod 2 = 1
        ''' passes, while 20 Mod 2 = 0 fails.
        ''' </summary>
        Public Sub Validate()
            If chkPerformXyCalibration.Checked = False Then
                If nudFovWidth.Value <= 0 Then
                    nudFovWidth.Focus()

                    Throw New Exception("Enter a valid 'User Defined FOV' Width greater than zero.")
                End If

                If nudNumberOfMeasurements IsNot Nothing Then
                    If nudNumberOfMeasurements.Value Mod 2 <> 1 Then
                        nudNumberOfMeasurements.Focus()

                        Throw New Exception("'# Meas' must be an odd value.")
                    End If
                End If
            End If
        End Sub

        Public ReadOnly Property DepthOfField As Single_w_length
            Get
                ' Twice the calibration range, so a range of 2.5 mm gives a depth of field of 5
                ' mm.
                Return New Single_w_length(nudCalibrationRange.Value * 2, units.length.millimeter)
            End Get
        End Property
        Public ReadOnly Property NumberOfMeasurements As Integer
            Get
                ' Falls back to 19 when the control was never created, an odd count that matches
                ' the rule in Validate.
                If nudNumberOfMeasurements Is Nothing Then Return 19

                Return nudNumberOfMeasurements.Value
            End Get
        End Property
        ''' <summary>
        ''' Gives 2 when the order control is absent or Fractional is selected, so the order
        ''' control's value is used only for Polynomial.
        ''' </summary>
        Public ReadOnly Property Order As Integer
            Get
                If nudOrder Is Nothing Then
                    Return 2
                Else
                    If rbtFractional.Checked Then
                        Return 2
                    Else
                        Return nudOrder.Value
                    End If
                End If
            End Get
        End Property
        Public ReadOnly Property CalibrationMethod As CalibrationMethodValue
            Get
                ' A missing radio button means Fractional, which agrees with Order returning 2 in
                ' the same case.
                If rbtFractional Is Nothing Then Return CalibrationMethodValue.Fractional

                If rbtFractional.Checked Then
                    Return CalibrationMethodValue.Fractional
                Else
                    Return CalibrationMethodValue.Polynomial
                End If
            End Get
        End Property

        Public Property XyCalibrationTargets As List(Of XyCalibrationTarget)
            Get
                ' The new list holds the same target objects. Adding or removing items in it
                ' leaves the stored list unchanged, but edits to a target are shared.
                Dim theList = New List(Of XyCalibrationTarget)

                For Each target In mXyCalibrationTargets
                    theList.Add(target)
                Next

                Return theList
            End Get
            Set(targets As List(Of XyCalibrationTarget))
                If targets Is Nothing Then Throw New Exception("XyCalibrationTargets list cannot be null.")
                If targets.Count = 0 Then Throw New Exception("XyCalibrationTargets list cannot be empty.")

                ' Each call replaces the stored list, so earlier targets and combo entries are
                ' dropped.
                mXyCalibrationTargets = New List(Of XyCalibrationTarget)

                'single target (presuming multi-target calibration not selected)...
                'Note 1: the single target could be implied as well... must be a better way to do this!
                'Note 2: is this the best place to do this?
                If targets.Count = 1 AndAlso (targets(0).CircleSpacing Is Nothing OrElse targets(0).CircleGridLayout.IsEmpty) Then
                    'use preferred unit as default circle spacing?
                    'i.e if user is using f-theta the default target should be 1 mm...
                    'Remember: this is the recommended target for the preferred lens..
                    If targets(0).MinFov Is Nothing OrElse targets(0).MaxFov Is Nothing Then

                        ' A target without spacing or layout is completed later from the editors,
                        ' but it still needs its FOV bounds.
                        Throw New Exception("User-defined XY calibration target requires MinFov and MaxFov")
                    End If

                    ' Single-target layout: the combo is hidden and the editors are shown. Each
                    ' add or remove is guarded, so repeated calls never put a control on the panel
                    ' twice.
                    If mPanel.Controls.Contains(cmbCircleGrid) Then _
                        mPanel.Controls.Remove(cmbCircleGrid)

                    If Not mPanel.Controls.Contains(lblCircleSpacing) Then _
                        mPanel.Controls.Add(lblCircleSpacing)

                    If Not mPanel.Controls.Contains(nudCircleSpacing) Then _
                        mPanel.Controls.Add(nudCircleSpacing)

                    If Not mPanel.Controls.Contains(lblColumnCount) Then _
                        mPanel.Controls.Add(lblColumnCount)

                    If Not mPanel.Controls.Contains(nudColumnCount) Then _
                        mPanel.Controls.Add(nudColumnCount)

                    If Not mPanel.Controls.Contains(lblRowCount) Then _
                        mPanel.Controls.Add(lblRowCount)

                    If Not mPanel.Controls.Contains(nudRowCount) Then _
                        mPanel.Controls.Add(nudRowCount)

                    ' Stores a new target built from the supplied one rather than the caller's
                    ' object.
                    mXyCalibrationTargets.Add(New XyCalibrationTarget(targets(0)))

                    ' Prefills the editors from whatever parts the target already defines. The
                    ' rest keep their current values.
                    If mXyCalibrationTargets(0).CircleSpacing IsNot Nothing Then _
                        nudCircleSpacing.Value = mXyCalibrationTargets(0).CircleSpacing.val_as(units.length.millimeter)

                    If mXyCalibrationTargets(0).CircleGridLayout.IsEmpty = False Then
                        nudColumnCount.Value = mXyCalibrationTargets(0).CircleGridLayout.Width
                        nudRowCount.Value = mXyCalibrationTargets(0).CircleGridLayout.Height
                    End If

                    ' Leaves the combo items untouched in this layout, since CalibrationTarget
                    ' reads the editors instead.
                    Return
                    'multi-target list
                Else
                    'make sure target list is fully defined
                    If (From t In targets Where Not t.FullyDefined).Any Then _
                        Throw New Exception("1 or more supplied XY Calibration targets are not fully defined.")

                    'add combobox back to panel
                    If Not mPanel.Controls.Contains(cmbCircleGrid) Then _
                        mPanel.Controls.Add(cmbCircleGrid)

                    ' Multi-target layout, the reverse of the single-target case: the combo is
                    ' shown and the editors are removed.
                    If mPanel.Controls.Contains(lblCircleSpacing) Then _
                        mPanel.Controls.Remove(lblCircleSpacing)

                    If mPanel.Controls.Contains(nudCircleSpacing) Then _
                        mPanel.Controls.Remove(nudCircleSpacing)

                    If mPanel.Controls.Contains(lblColumnCount) Then _
                        mPanel.Controls.Remove(lblColumnCount)

                    If mPanel.Controls.Contains(nudColumnCount) Then _
                        mPanel.Controls.Remove(nudColumnCount)

                    If mPanel.Controls.Contains(lblRowCount) Then _
                        mPanel.Controls.Remove(lblRowCount)

                    If mPanel.Controls.Contains(nudRowCount) Then _
                        mPanel.Controls.Remove(nudRowCount)

                    ' Items are rebuilt in list order, so combo index i is list index i, which
                    ' CalibrationTarget depends on. A spacing of 0.5 mm is shown as "0.5".
                    cmbCircleGrid.Items.Clear()

                    For Each target In targets
                        mXyCalibrationTargets.Add(target)
                        cmbCircleGrid.Items.Add(target.CircleSpacing.val_as(units.length.millimeter).ToString("F1"))
                    Next

                    ' Always starts with the first target selected.
                    cmbCircleGrid.SelectedIndex = 0
                End If
            End Set
        End Property

        Public Property CalibrationTarget As XyCalibrationTarget
            Get
                ' A lone incomplete target is completed from the editors. With spacing 1.5, 11
                ' columns and 9 rows, the copy gets 1.5 mm and an 11x9 layout. In both branches a
                ' copy is returned, so the caller cannot change the stored targets.
                If mXyCalibrationTargets.Count = 1 And Not mXyCalibrationTargets(0).FullyDefined Then
                    'get a copy of the inherited xy calibration target and apply custom settings
                    Dim customTarget = New XyCalibrationTarget(mXyCalibrationTargets(0))

                    customTarget.CircleSpacing = New Single_w_length(Convert.ToSingle(nudCircleSpacing.Value), units.length.millimeter)
                    customTarget.CircleGridLayout = New Size(Convert.ToInt32(nudColumnCount.Value),
                                                             Convert.ToInt32(nudRowCount.Value))

                    Return New XyCalibrationTarget(customTarget)
                Else
                    'return a copy of the specified calibration target..
                    Return New XyCalibrationTarget(mXyCalibrationTargets(cmbCircleGrid.SelectedIndex))
                End If
            End Get

            Set(target As XyCalibrationTarget)

                If target Is Nothing Then Throw New Exception("CalibrationTarget cannot be null.")

                ' Targets are matched by their spacing in millimetres, rounded to one decimal
                ' place. Spacings of 1.02 and 0.98 both give "1.0", so the first such target wins.
                ' A target without a spacing (a user-defined one) matches none.
                Dim index = mXyCalibrationTargets.FindIndex(Function(x) x.CircleSpacing IsNot Nothing AndAlso x.CircleSpacing.val_as(units.length.millimeter).ToString("F1") =
                                                            target.CircleSpacing.val_as(units.length.millimeter).ToString("F1"))

                If index < 0 Then Throw New Exception("The specified CalibrationTarget (" & _
                                                      target.CircleSpacing.val_as(units.length.millimeter).ToString("F1") & _
                                                      ") is not part of the XyCalibrationTargets list.")


                ' Changing SelectedIndex from code does not raise SelectionChangeCommitted, which
                ' only fires on a user choice.
                cmbCircleGrid.SelectedIndex = index
            End Set
        End Property

        ''' <summary>
        ''' The radio buttons may not exist, so their handlers are removed only when present. The
        ''' handlers are detached before the base class disposes the panel.
        ''' </summary>
        Public Overloads Sub Dispose()
            If rbtFractional IsNot Nothing Then RemoveHandler rbtFractional.Click, AddressOf rbtFractional_Click
            If rbtPolynomial IsNot Nothing Then RemoveHandler rbtPolynomial.Click, AddressOf rbtPolynomial_Click


            RemoveHandler chkPerformXyCalibration.Click, AddressOf chkPerformXyCalibration_Click
            RemoveHandler nudFovWidth.ValueChanged, AddressOf nudFovWidth_ValueChanged
            RemoveHandler cmbCircleGrid.SelectionChangeCommitted, AddressOf cmbCircleGrid_SelectionChangeCommitted
            RemoveHandler nudCalibrationRange.TextChanged, AddressOf nudCalibrationRange_TextChanged
            RemoveHandler btnSetToMax.Click, AddressOf btnSetToMax_Click

            MyBase.Dispose()
        End Sub

        Private Class NumericUpDown2
            Inherits NumericUpDown
            Private InternalTextbox As TextBox
            Private mEnteredText As String

            Sub New()
                ' The edit area is found as the child control whose base type is TextBox. First
                ' throws if no such child exists.
                InternalTextbox = (From x As Control In Me.Controls Where x.GetType.BaseType Is GetType(TextBox)).First

                AddHandler InternalTextbox.Enter, AddressOf InternalTextbox_Enter
                AddHandler InternalTextbox.TextChanged, AddressOf InternalTextbox_TextChanged
                AddHandler InternalTextbox.Validating, AddressOf InternalTextbox_Validating
            End Sub

            Public Overloads Sub Dispose()
                MyBase.Dispose()

                RemoveHandler InternalTextbox.Enter, AddressOf InternalTextbox_Enter
                RemoveHandler InternalTextbox.TextChanged, AddressOf InternalTextbox_TextChanged
                RemoveHandler InternalTextbox.Validating, AddressOf InternalTextbox_Validating
            End Sub

            Private Sub InternalTextbox_Enter(sender As Object, e As EventArgs)

                ' On entry, records the current value formatted to DecimalPlaces as the text to
                ' restore. For example, 3.5 with two places gives "3.50".
                mEnteredText = Value.ToString("F" & DecimalPlaces)

            End Sub

            Private Sub InternalTextbox_TextChanged(sender As Object, e As EventArgs)

                ' Only typing while the box has focus updates the recorded text. Text set by code
                ' while unfocused does not replace it.
                If InternalTextbox.Focused Then mEnteredText = InternalTextbox.Text
            End Sub

            Private Sub InternalTextbox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
                Dim TempValue As Decimal

                ' Text that is not a number is replaced with the last recorded text.
                If Decimal.TryParse(mEnteredText, TempValue) = False Then
                    InternalTextbox.Text = mEnteredText
                    Exit Sub
                End If

                ' With zero places the fraction is rounded into the whole part. "12.7" splits into
                ' 12 + CInt(".7") = 13, and "12.4" gives 12.
                If DecimalPlaces = 0 Then
                    'This is needed to prevent significant digits at zero DecimalPlaces
                    Dim intIndex As Integer = TempValue.ToString.IndexOf(".")
                    Select Case intIndex
                        Case 0
                            TempValue = CInt(TempValue.ToString.Substring(intIndex))
                        Case Is > 0
                            TempValue = CDbl(TempValue.ToString.Remove(intIndex)) + CInt(TempValue.ToString.Substring(intIndex))
                    End Select
                Else
                    ' Rounds through a string. With two places, 3.456 becomes "3.46" and then
                    ' 3.46.
                    TempValue = TempValue.ToString("F" & DecimalPlaces)
                End If

                ' The bounds are formatted the same way before comparing. Out-of-range text is
                ' reverted, and the rounded TempValue itself is never written back to the control.
                If TempValue > Maximum.ToString("F" & DecimalPlaces) Or TempValue < Minimum.ToString("F" & DecimalPlaces) Then
                    InternalTextbox.Text = mEnteredText
                End If
            End Sub

        End Class

    End Class

    Partial Public Class Setup2
        Inherits WizardPanel

        ''' <summary>
        ''' These events report changes from the camera and alignment grid controls to listeners
        ''' outside the panel.
        ''' </summary>
        Public Event UpdateAlignmentGridVerticalOffset As UpdateAlignmentGridVerticalOffsetEventHandler
        Public Event ChangeZoom As ChangeZoomEventHandler
        Public Event GainChanged As GainChangedEventHandler
        Public Event ExposureChanged As ExposureChangedEventHandler


        ''' <summary>
        ''' Settle time, gain and exposure each pair a label with a numeric box. Gain and exposure
        ''' also have a track bar.
        ''' </summary>
        Private lblMotionSettleTime As Label
        Private nudMotionSettleTime As NumericUpDown
        Private WorkingNumericUpDownValue As Decimal
        Private CameraResolution As Size
        Private lblGain As Label
        Private nudGain As NumericUpDown
        Private tbarGain As TrackBar
        Private lblExposure As Label
        Private nudExposure As NumericUpDown
        Private tbarExposure As TrackBar
        Private chkFullZoom As CheckBox
        Private lblAlignmentGridVerticalOffset As Label
        Private nudAlignmentGridVerticalOffset As NumericUpDown
    End Class
End Class
