' Plots profile steps on a ZedGraph chart, fills and colours the profile table, shows hover
' tooltips for action markers, and handles the menu and status-bar items of the thermal profiler
' form. Graph curves are looked up by label: "Desired Profile", each thermocouple name from the
' temperature controller driver, and action names from ProfileActionValue. The graph and table
' therefore expect the form to have created curves and columns with those exact names.
' UserConfiguration.Singleton() is the shared store: UpdateTable reads the auto-scroll and
' error-band settings, and the menu handlers here write and save them. UpdateTable replaces a row
' in place, so a row must already exist at that index unless it is an insert or manual mode is on.
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports VelmeRel.Utility.StringExtensions
Imports ZedGraph

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region "Initialization"

    ''' <summary>
    ''' Builds a new output configuration on each call, limited to the top-level partition whose
    ''' full path ends in "SearchArea". Files written with it get the "_SearchArea" suffix.
    ''' </summary>
    Private Function SearchAreaAkxDispOutput() As OutputConfigAkxDisp
        Dim AkxDispOutput = New OutputConfigAkxDisp With {
            .Name = "SearchArea",
            .TopLevelOnly = True,
            .FilenameSuffix = "_SearchArea",
            .TopLevelPartitionFullPathEnding = "SearchArea"
        }
        Return AkxDispOutput
    End Function
#End Region

#Region "OK To Start"

    Private Function OkToStart() As Boolean
        ' The exhaust prompt is skipped entirely when the setting is False. The checks that follow
        ' return True at the first condition that allows a start, so the user is asked only when
        ' every earlier test has passed.
        If (UserConfiguration.Singleton().ExhaustOnNagAtProfileStart = False) Then Return True
        Select Case AnalysisEngine.singleton.BasePlatform
            ' These three platforms match an empty case and fall through to the exhaust check.
            ' Every other platform starts without a prompt.
            Case AnalysisEngine.Equipment_t.C_300_ThermChmbr, AnalysisEngine.Equipment_t.C_300_ThermChmbr_LTC, AnalysisEngine.Equipment_t.C_400
            Case Else : Return True
        End Select

        ' A temperature controller that does not expose the exhaust output property cannot be
        ' checked, so the start goes ahead.
        If (DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.PLC_Output3_Exhaust) = False) Then Return True
        If (CBool(DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.PLC_Output3_Exhaust).val) = True) Then Return True

        ' Reached only when the exhaust output reads False. Answering No is the only path that
        ' returns False and blocks the start.
        If MessageBox.Show("The Exhaust fan is not on. Start profile anyway?", "Profile Execution Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            Return True
        End If
        Return False
    End Function
#End Region


#Region "Graph Update"

    'this is the internally used graph pane

    ''' <summary>
    ''' Plots a profile step.
    ''' </summary>
    Public Sub UpdateGraph(ByVal Item As OutputProfileStep, ByVal PlotSetpoint As Boolean)
        ' Step duration in whole seconds. It sets the X spacing used below when a repeated step
        ' shifts points to the right.
        Dim TimePerProfileStep As Integer = CInt(UserConfiguration.Singleton().TimePerProfileStep.val_as(units.time.second))
        If (PlotSetpoint) Then
            'plot setpoint
            Dim Curve As LineItem = ZedGraphControl1.GraphPane.CurveList("Desired Profile")
            ' Setpoint mode treats Item as an InputProfileStep and plots its first setpoint only.
            ' CInt rounds both X and Y to whole seconds and whole degrees.
            Curve.AddPoint(CInt(Item.ElapsedTime.val_as(units.time.second)), CInt(CType(Item, InputProfileStep).Setpoints(0).val_as(units.temperature.celsius)))
        ElseIf (Item.Repeated) Then
            'plot the current tc
            For CurveIdx As Integer = 0 To myPane.CurveList.Count - 1
                Dim CurveName As String = myPane.CurveList(CurveIdx).Label.Text
                ' Curves labelled "Process…" or with "htr" anywhere in the label are left alone.
                ' The thermocouple loop below appends to the matching curves instead.
                If Not (CurveName.StartsWith("Process") Or CurveName.ToLower.Contains("htr")) Then
                    Select Case myPane.CurveList(CurveIdx).Label.Text
                        Case "Desired Profile"
                            Dim TCList As PointPairList = CType(myPane.CurveList(CurveIdx).Points, PointPairList)
                            ' The duplicate point copies the Y value at StepIndex and is placed at
                            ' the actual elapsed time, so the repeated step shows as a flat
                            ' segment.
                            TCList.Insert(Item.StepIndex, New PointPair(CInt(Item.ElapsedTime.val_as(units.time.second)), TCList(Item.StepIndex).Y))
                            For TCPntIdx As Integer = Item.StepIndex + 1 To TCList.Count - 1
                                ' Every point after the insertion is re-spaced onto the nominal
                                ' grid. With 60 s per step, points at indices 4, 5 and so on get X
                                ' = 240, 300 and so on.
                                TCList(TCPntIdx).X = TCPntIdx * TimePerProfileStep
                            Next
                        Case Else
                            System.Console.WriteLine("UpdateIndex = " & Item.StepIndex)
                            Dim TCList As PointPairList = CType(myPane.CurveList(CurveIdx).Points, PointPairList)
                            For TCPntIdx As Integer = 0 To TCList.Count - 1
                                ' Points at or after the repeated step move right by one step.
                                ' With StepIndex 3 and 60 s per step, a point at X = 180 moves to
                                ' 240, and a point at X = 120 stays where it is.
                                If TCList(TCPntIdx).X >= Item.StepIndex * TimePerProfileStep Then
                                    TCList(TCPntIdx).X = TCList(TCPntIdx).X + TimePerProfileStep
                                End If
                            Next
                    End Select
                End If
            Next
        End If

        For TCIdx As Integer = 0 To DriverMgr.singleton.drv_temperature_controller.tc_count_user - 1
            Dim Curve As LineItem = ZedGraphControl1.GraphPane.CurveList(DriverMgr.singleton.drv_temperature_controller.tc_names(TCIdx))
            Dim ProcessTemp As Double
            ' Curves are found by thermocouple name. A thermocouple without a curve, or whose
            ' curve is hidden, is skipped, and no point is added for it.
            If (Curve Is Nothing = False) AndAlso (Curve.IsVisible) Then
                If Item.ProcessTemperatures(TCIdx).unit.is_none Then
                    ' A reading with no unit is plotted at Double.MaxValue rather than dropped.
                    ' This keeps each curve's point count in step with the profile steps.
                    ProcessTemp = Double.MaxValue
                Else
                    ProcessTemp = CInt(Item.ProcessTemperatures(TCIdx). _
                                          val_as(units.temperature.celsius))
                End If
                Curve.AddPoint(CInt(Item.ElapsedTime.val_as(units.time.second)), ProcessTemp)
            End If
        Next

        ' AxisChange recomputes the axis ranges for the new points before Invalidate triggers the
        ' repaint.
        ZedGraphControl1.AxisChange()
        ZedGraphControl1.Invalidate()
    End Sub
#End Region

#Region "Table Update"

    Private Sub ConfigureTableColumnVisibility()

        ' Column order follows the controller's user thermocouple indices. A column is shown only
        ' when its index is in the ActiveThermocouple list.
        For i As Integer = 0 To DriverMgr.singleton.drv_temperature_controller.tc_count_user - 1
            ' Column names are "col" plus the camel-cased thermocouple name; a rename renames the column.
            Dim ColumnName As String = "col" & DriverMgr.singleton.drv_temperature_controller.tc_names(i).ToCamelCase()

            If mDataGridView.Columns.Contains(ColumnName) Then
                mDataGridView.Columns(ColumnName).Visible = UserConfiguration.Singleton().ActiveThermocouple.Contains(i)
            End If
        Next

        If mDataGridView.Columns.Contains("colDeltaT") Then
            ' A temperature difference needs at least two thermocouples, so the DeltaT column is
            ' hidden when one or none is active.
            If UserConfiguration.Singleton().ActiveThermocouple.Count > 1 Then
                mDataGridView.Columns("colDeltaT").Visible = True
            Else
                mDataGridView.Columns("colDeltaT").Visible = False
            End If
        End If

        If mDataGridView.Columns.Contains("colPosition") Then
            ' The position column follows the form's PositionAvailable flag.
            mDataGridView.Columns("colPosition").Visible = PositionAvailable
        End If
    End Sub

    ''' <summary>
    ''' Updates the Profile Table
    ''' If Insert is true, then the Row is inserted before Index
    ''' Otherwise the row replaces the current data at Index.
    ''' If Manual mode is true, the row is added at the end of the existing table.
    ''' </summary>
    Public Sub UpdateTable(ByVal Index As Integer, ByVal Row As DataGridViewRow, ByVal Insert As Boolean)
        If Insert Then
            mDataGridView.Rows.Insert(Index, Row)
        Else
            If (tsmiManualMode.Checked) Then
                ' In manual mode a non-insert call appends the row and ignores its position. The
                ' colouring below still applies to the row at Index.
                mDataGridView.Rows.Add(Row)
            Else
                Dim RowToUpdate As DataGridViewRow = mDataGridView.Rows(Index)
                For CellIdx As Integer = 0 To RowToUpdate.Cells.Count - 1
                    ' Values are copied cell by cell by position into the existing row, so Row
                    ' must have at least as many cells as that row.
                    RowToUpdate.Cells.Item(CellIdx).Value = Row.Cells.Item(CellIdx).Value
                Next
            End If
        End If
        ' Even indices are Yellow when inserted and LightBlue when replaced, and odd indices are
        ' always Gainsboro. For example, an insert at 4 turns yellow, a replace at 4 turns light
        ' blue, and any call at 5 turns gray.
        If Index Mod 2 = 0 Then
            If Insert Then
                mDataGridView.Rows(Index).DefaultCellStyle.BackColor = Color.Yellow
            Else
                mDataGridView.Rows(Index).DefaultCellStyle.BackColor = Color.LightBlue
            End If
        Else
            mDataGridView.Rows(Index).DefaultCellStyle.BackColor = Color.Gainsboro
        End If

        If (UserConfiguration.Singleton().ProfileTableAutoScroll = True) Then
            'If the newly inserted row is below the portion of the table being shown, scroll accordingly
            Dim DisplayedRowCount As Integer = mDataGridView.DisplayedRowCount(False)
            ' The last fully shown row is FirstDisplayedScrollingRowIndex + DisplayedRowCount - 1.
            ' With row 10 at the top and 15 rows shown, that is row 24, so Index 25 scrolls
            ' row 25 into view. Making it the current cell scrolls it there also under Mono.
            If ((Index > mDataGridView.FirstDisplayedScrollingRowIndex + DisplayedRowCount - 1)) Then
                mDataGridView.CurrentCell = mDataGridView.Rows(Index).Cells(0)
            End If
        End If

    End Sub

#End Region


#Region "Menu Strip"


    Private Sub PauseResumeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PauseResumeToolStripMenuItem.Click
        ' The menu text doubles as the pause state. Each click toggles the profiler and swaps the
        ' text, and any other text does nothing.
        Select Case PauseResumeToolStripMenuItem.Text
            Case "Pause"
                ThermalProfiler.singleton.pause()
                PauseResumeToolStripMenuItem.Text = "Resume"
            Case "Resume"
                ThermalProfiler.singleton.resume()
                PauseResumeToolStripMenuItem.Text = "Pause"
        End Select
    End Sub

    Private Sub Summary()
        Dim Summary As New frmProfileSummary()
        Summary.InputProfileSteps = myInputProfileSteps
        ' The output profile is passed only once one exists, so the summary can open before a run
        ' has produced any output.
        If Not myOutputProfile Is Nothing Then
            Summary.OutputProfile = myOutputProfile
        End If
        ' The summary opens as a modal dialog, so the form waits until it is closed.
        Summary.ShowDialog()
    End Sub

    Private Sub SummaryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SummaryToolStripMenuItem.Click
        Summary()
    End Sub

#End Region

#Region "ZedGraph Tooltip"
    Private Sub ZedGraphControl1_MouseHover(sender As Object, e As EventArgs)

        ' Cursor.Position is in screen coordinates. It is converted to graph client coordinates
        ' before the nearest-point search.
        Dim MouseLocation As Point = ZedGraphControl1.PointToClient(Cursor.Position)
        Dim Curve As CurveItem
        Dim Index As Integer

        System.Console.WriteLine(MouseLocation.ToString)
        Dim SearchPoint As New PointF(MouseLocation.X, MouseLocation.Y)
        If myPane.FindNearestPoint(SearchPoint, Curve, Index) Then
            If (Curve.Points Is Nothing = False) AndAlso (TypeOf (Curve.Points) Is PointPairList) Then
                ' Only curves on the first Y axis get tooltips. The tooltip is drawn 15 px right
                ' of and 75 px below the cursor.
                If (Curve.YAxisIndex = 0) Then
                    MouseLocation = New Point(MouseLocation.X + 15, MouseLocation.Y + 75)

                    Select Case Curve.Label.Text
                        ' Curve labels are matched against ProfileActionValue names, and the label
                        ' picks how the point's Tag is read. Labels that match no case show no
                        ' tooltip.
                        Case ProfileActionValue.CommandControllerConfiguration.ToString
                            If Curve.Points(Index).Tag.GetType Is GetType(property_set) Then
                                Dim Pset As property_set = CType(Curve.Points(Index).Tag, property_set)
                                Dim TextOut As String = "Controller Parameters" & vbLf & ProfileAction.ControllerParametersSummary(Pset, False)
                                mActionTooltip.Show(TextOut, Me, MouseLocation)
                            End If

                        Case ProfileActionValue.CommandWaitForTemperature.ToString
                            If Curve.Points(Index).Tag.GetType Is GetType(property_set) Then
                                Dim Pset As property_set = CType(Curve.Points(Index).Tag, property_set)
                                Dim TextOut As String = "Wait For Temperature"
                                If Pset(ProfileAction.ProfileActionPropertyName.Logic).val = ProfileAction.WaitForTemperatureLogic.CROSSOVER.ToString Then
                                    ' With crossover logic the bands are shown signed. For
                                    ' example, UpperBand 5 and LowerBand 3 give "+5 Above" and "-3
                                    ' Below", while a LowerBand of "-3" keeps its sign without a
                                    ' second minus.
                                    Dim TempT As String = "+" & Pset(ProfileAction.ProfileActionPropertyName.UpperBand).val & " Above"
                                    Dim TempB As String = Pset(ProfileAction.ProfileActionPropertyName.LowerBand).val & " Below"
                                    If Not TempB.StartsWith("-") Then
                                        TempB = "-" & TempB
                                    End If
                                    TextOut = TextOut & vbLf & TempT & vbLf & TempB
                                ElseIf Pset(ProfileAction.ProfileActionPropertyName.Logic).val = ProfileAction.WaitForTemperatureLogic.ENCLOSE.ToString Then
                                    TextOut = TextOut + vbLf & "Wait For Crossover"
                                End If
                                mActionTooltip.Show(TextOut, Me, MouseLocation)
                            End If
                        Case ProfileActionValue.LowerSearchArea.ToString
                            ' Raise and lower markers carry their amount as a Single_w_unit in the
                            ' Tag, shown as that value's text.
                            Dim TextOut As String = "Lower" & vbLf & CType(Curve.Points(Index).Tag, Single_w_unit).ToString
                            mActionTooltip.Show(TextOut, Me, MouseLocation)

                        Case ProfileActionValue.RaiseSearchArea.ToString
                            Dim TextOut As String = "Raise" & vbLf & CType(Curve.Points(Index).Tag, Single_w_unit).ToString
                            mActionTooltip.Show(TextOut, Me, MouseLocation)

                        Case ProfileActionValue.MethodAcquisition.ToString
                            'Initially, display the acquisition temp
                            Dim TextOut As String = "Acquisition"
                            If (Not Curve.Points(Index).Tag Is Nothing) AndAlso (Curve.Points(Index).Tag.GetType Is GetType(Single_w_unit)) Then
                                Dim AcquisitionTemp As Single_w_unit = CType(Curve.Points(Index).Tag, Single_w_unit)
                                ' "Nom Temp" is added only when the rounded plotted Y differs from
                                ' the rounded acquisition temperature. For example, a Y of 149.6
                                ' rounds to 150 and matches a Tag of 150 °C, so it is left out.
                                If (CInt(Curve.Points(Index).Y) <> CInt(AcquisitionTemp.val_as(temperature.celsius))) Then
                                    TextOut = TextOut + vbLf & "Nom Temp " & CInt(AcquisitionTemp.val_as(temperature.celsius))
                                End If
                            End If

                            'Next, check if the user hovered above the associated WITTemp point.
                            'If so, append the relevant WIT parameters to the tooltip.

                            Dim CorrespondingWITTempCurve As CurveItem = myPane.CurveList(ProfileActionValue.CommandWaitForTemperature.ToString() & "Indicator")
                            Dim CorrespondingWITTempIdx As Integer
                            Dim CorrespondingWITTempCurve1 As CurveItem
                            ' This overload searches only the wait-for-temperature indicator
                            ' curve. It returns the curve actually hit and the point index.
                            If (myPane.FindNearestPoint(SearchPoint, CorrespondingWITTempCurve, CorrespondingWITTempCurve1, CorrespondingWITTempIdx)) Then
                                'The mouse was near at least one WaitForTemperature data point.  Get the curve item and index.
                                If (CorrespondingWITTempCurve1.Points Is Nothing = False) AndAlso (TypeOf (CorrespondingWITTempCurve1.Points) Is PointPairList) Then
                                    'We have a curve, now ensure that it is a WIT curve.
                                    If (CorrespondingWITTempCurve1.YAxisIndex = 0) AndAlso (CorrespondingWITTempCurve Is CorrespondingWITTempCurve1) AndAlso (CInt(CorrespondingWITTempCurve.Points(CorrespondingWITTempIdx).X) = CInt(Curve.Points(Index).X)) AndAlso (CorrespondingWITTempCurve.Points(CorrespondingWITTempIdx).Tag.GetType Is GetType(property_set)) Then
                                        'Ensure that the curve indeed contains a property set (hopefully WaitForTemperatureProperties)
                                        Dim Pset As property_set = CType(CorrespondingWITTempCurve1.Points(CorrespondingWITTempIdx).Tag, property_set)
                                        ' Wait-for-temperature details are added only when the hit
                                        ' point lies on the indicator curve at the same
                                        ' whole-second X as the acquisition point and carries a
                                        ' property set.
                                        TextOut = TextOut + "," & vbLf & "Wait For Temperature"
                                        If Pset(ProfileAction.ProfileActionPropertyName.Logic).val = ProfileAction.WaitForTemperatureLogic.CROSSOVER.ToString Then
                                            Dim TempT As String = "+" & Pset(ProfileAction.ProfileActionPropertyName.UpperBand).val & " Above"
                                            Dim TempB As String = Pset(ProfileAction.ProfileActionPropertyName.LowerBand).val & " Below"
                                            If Not TempB.StartsWith("-") Then
                                                TempB = "-" & TempB
                                            End If
                                            TextOut = TextOut + vbLf & TempT + vbLf + TempB
                                        ElseIf Pset(ProfileAction.ProfileActionPropertyName.Logic).val = ProfileAction.WaitForTemperatureLogic.ENCLOSE.ToString Then
                                            TextOut = TextOut + vbLf & "Wait For Crossover"
                                        End If

                                    End If
                                End If
                            End If
                            mActionTooltip.Show(TextOut, Me, MouseLocation)


                        Case ProfileActionValue.SetCoolingValvePercent.ToString, ProfileActionValue.SetExternalHeaterPercent.ToString
                            Dim TextOut As String = ""
                            If (Curve.Points(Index).Tag Is Nothing = False) Then
                                ' The label is split from camel case and followed by the percent
                                ' value from the Tag. If the Tag is missing, an empty tooltip is
                                ' shown.
                                TextOut = String.Concat(FromCamelCase(Curve.Label.Text), " ", CType(Curve.Points(Index).Tag, Single_w_unit).val, "%")
                            End If

                            mActionTooltip.Show(TextOut, Me, MouseLocation)

                        Case ProfileActionValue.ExecuteTensileTest.ToString, ProfileActionValue.LaunchNotepad.ToString, ProfileActionValue.TrainVibrationSensor.ToString, ProfileActionValue.ScheduleLongtermMethods.ToString, ProfileActionValue.WaitForVibrationsToSettle.ToString
                            ' These actions carry no parameters, so the tooltip is just the label
                            ' split from camel case.
                            Dim TextOut As String = FromCamelCase(Curve.Label.Text)
                            mActionTooltip.Show(TextOut, Me, MouseLocation)
                    End Select
                End If

            End If
        End If
    End Sub


    Private Function ZedGraphControl1_MouseMoveEvent(ByVal sender As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        ' Movements of one pixel or less are ignored, so the tooltip shown on hover is not hidden
        ' by small cursor jitter.
        If (Math.Abs(e.Location.X - LastMouseLocation.X) > 1) Or (Math.Abs(e.Location.Y - LastMouseLocation.Y) > 1) Then
            LastMouseLocation = e.Location
            mActionTooltip.Hide(Me)
            ' Sends the graph control a window message through its native handle right after the
            ' tooltip is hidden. The function returns the default False, so ZedGraph still runs
            ' its own mouse-move handling.
            Win32API.SendMessage(CInt(sender.Handle), &H2A3, CInt(IntPtr.Zero), CInt(IntPtr.Zero))
        End If
    End Function
#End Region

#Region "View"

    Private Sub ShowLegendToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowLegendToolStripMenuItem.Click
        ' The legend follows the menu item's checked state, and Invalidate repaints the graph so
        ' the change shows at once.
        myPane.Legend.IsVisible = ShowLegendToolStripMenuItem.Checked
        ZedGraphControl1.Invalidate()
    End Sub

    Private Sub AutoScrollToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScrollToolStripMenuItem.Click
        ' The setting is saved straight away and read by UpdateTable on every row, so the change
        ' takes effect from the next row.
        UserConfiguration.Singleton().ProfileTableAutoScroll = AutoScrollToolStripMenuItem.Checked
        UserConfiguration.Singleton().Save()
    End Sub

#End Region

#Region "Error Band"

    ''' <summary>
    ''' Launches a dialog to request the error band from the user.  If the user clicks "OK", the
    ''' value is stored in UserConfiguration.Singleton().ErrorBand and passed to the thermal profiler.
    ''' </summary>
    Private Sub LaunchErrorBandDialog()
        Dim NumericalInputDialog As INumericalInputDialog = New VelmeRel.Controls.NumericalInputDialog()
        ' The dialog allows whole degrees from 0 to 350 and starts at the current error band
        ' converted to Celsius.
        NumericalInputDialog.Minimum = 0
        NumericalInputDialog.Maximum = 350
        NumericalInputDialog.DecimalPlaces = 0
        NumericalInputDialog.Title = "Profile Setup"
        NumericalInputDialog.Label = "Error Band (°C)"
        NumericalInputDialog.Value = CType(UserConfiguration.Singleton().ErrorBand.val_as(units.temperature.celsius), Decimal)
        ' Cancel leaves the configuration, status label and profiler untouched.
        If (NumericalInputDialog.ShowDialog() = DialogResult.OK) Then
            'The user clicked "Ok", store the results
            UserConfiguration.Singleton().ErrorBand = New Single_w_temperature(CType(NumericalInputDialog.Value, Single), units.temperature.celsius)
            UserConfiguration.Singleton().Save()
            ' The value was just stored in Celsius, so the raw val shown in the status bar is in
            ' °C.
            tsslErrorBand.Text = "Error Band: " & CStr(UserConfiguration.Singleton().ErrorBand.val) & " °C"
            ' The profiler is updated after the configuration is saved, so the running profile and
            ' the saved setting hold the same value.
            ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.ERROR_BAND).[set](UserConfiguration.Singleton().ErrorBand)
        End If
    End Sub

    Private Sub tsslErrorBand_Click(sender As System.Object, e As System.EventArgs) Handles tsslErrorBand.Click
        ' Clicking the status-bar error band label opens the same dialog.
        LaunchErrorBandDialog()
    End Sub

#End Region

End Class
