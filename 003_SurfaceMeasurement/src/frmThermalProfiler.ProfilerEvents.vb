' Handles thermal profiler events on the form: each event handler is called with an event object,
' passes it to Invoke so that a matching _Handler method runs on the UI thread, and the handler
' then updates the gauge table, data table, graph, tabs, status bar and menus. Step events add
' data rows and, for set-temperature steps, a tab per measurement. Stop events record the output
' profile, report the stop reason and call StopProfile, which exports the profile text and graph
' image, waits on the background save dialog while the recipe processor is busy, and re-enables
' controls. State-changed events toggle menus and drag-drop by whether the profiler is running.
' LoadGaugeTable builds one row per gauge in list order, and the UpdateGaugeTable overloads later
' address rows by that same index.
Option Explicit On

#Region "Imports"
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.Graphing
Imports VelmeRel.ThermalProfile
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.Utility
Imports VelmeRel.Utility.GUI
Imports Atalasoft.Imaging
Imports System.Drawing.Text
#End Region

Partial Public Class frmThermalProfiler
	Inherits System.Windows.Forms.Form

#Region "Member Variables: Cooling Control"
#End Region

#Region "Member Variables: Manual Mode"
#End Region

#Region "Member Variables: Analysis Engine Progess Bar"
#End Region

#Region "Member Variables: Analysis Engine Queue"
#End Region

#Region "Member Variables: Temperature Data Table"
#End Region

#Region "Member Variables: Background Save In Progress"
#End Region

#Region "Member Variables: TabDisplay Save Image"
#End Region

#Region "Member Variables: Thermal Profiler"
#End Region

#Region "Member Variables: Camera Alignment Grid"
#End Region

#Region "Member Variables: Tabbed Recipe Runs"
#End Region

#Region "Member Variables: Tabs Follow Profile Progress"
#End Region

#Region "Member Variables: Power Output Limit"
#End Region

#Region "Profile Gauge Calculation Frequency"
#End Region

#Region "Member Variables: DataGridView (to set large/small necessary font size)"
#End Region

#Region "StopProfile"
	'*******************************************************************************
	'StopProfile
	'REVISION HISTORY
	'7/29/10    Auto save profile output data to file.  Save a graphic of the output profile
	'                   to the same path as the profile input file
	'
	'*******************************************************************************
	Private Sub StopProfile(ByVal OutputProfile As OutputProfile)

		' Manual mode puts its own start/stop controls into the stopped state before the save and
		' cleanup below.
		If tsmiManualMode.Checked Then
			myManualProfileControls.SetState(ManualProfileControls.StartStopProfileValue.StopProfile)
		End If

		'Ensure we are no longer in the save all mode.  Manual mode closes to Idle on its own
		RecipeProcessor.singleton.SaveResults = False

		'to fix bug with context menu staying visible on non-printing computer
		'this context menu appears after restarting the profile and clicking the
		'start/stop button, which called this function
		ContextMenuStrip1.Hide()

		' The save path is chosen by mode the same way as in ThermalProfiler_STEP_Handler at step
		' 0, so the status bar path and the exported files point to one folder; keep both
		' selections in step.
		Dim SavePath As String
		If tsmiManualMode.Checked Then
			SavePath = RecipeProcessor.singleton.ManualSavePathActual
		Else
			SavePath = RecipeProcessor.singleton.SavePathActual
		End If

		' The file name is the test id plus a fixed suffix, so a test id of T42 gives "T42 Output
		' Profile.txt" inside SavePath.
		Dim OutputProfileFilename As String = System.IO.Path.Combine(SavePath, UserConfiguration.Singleton.Metadata.TestId & " Output Profile.txt")
		' An export failure is logged and shown to the user, but the graph image save and the rest
		' of the cleanup still run.
		Try
			OutputProfile.Export(OutputProfileFilename, ExportProfileView())
		Catch ex As Exception
			LogFile.info("SurfaceMeasurement", "Error saving " & OutputProfileFilename & ": " & ex.Message)
			MessageBox.Show("There was an error saving the output profile." & vbLf & "See log for details.", "Save Profile Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
		End Try
		' The graph image goes to the same folder under the same test id, with a .png name, and is
		' not inside the Try.
		SaveProfileGraphImage(System.IO.Path.Combine(SavePath, UserConfiguration.Singleton.Metadata.TestId & " Output Profile.png"))
		' Lets pending UI messages run before the possibly modal progress dialog below.
		Application.DoEvents()

		' While the recipe processor still has work, the modal progress dialog holds the rest of
		' the cleanup until it is closed.
		If Not RecipeProcessor.singleton.Idle Then
			myBackgroundSaveProgressDialog.TopMost = True
			myBackgroundSaveProgressDialog.ShowDialog()
		End If

		' Undoes the disabling done at each set-temperature step in ThermalProfiler_STEP_Handler.
		TabControl1.Enabled = True
		Select Case AnalysisEngine.singleton.Equipment
			Case AnalysisEngine.Equipment_t.dfp2, AnalysisEngine.Equipment_t.dfp3, AnalysisEngine.Equipment_t.dfp4
				' The flag restores the alignment grid and live view at most once and is cleared,
				' so a later stop does not restart them.
				If DFP2_RestoreAlignmentGrid Then
					frmDFPCamera.AlignmentGridVisible(True, Me)
					frmDFPCamera.StartLiveView()
					DFP2_RestoreAlignmentGrid = False
				End If
		End Select

		' Gamma and GammaVideo leave the save-image menu item as it is; every other equipment type
		' shows it.
		Select Case AnalysisEngine.singleton.Equipment
			Case AnalysisEngine.Equipment_t.GammaVideo, AnalysisEngine.Equipment_t.Gamma
			Case Else
				TabDisplaySaveImageToolStripMenuItem.Visible = True
		End Select

		' For these base platforms the driver warning codes set a title suffix and the form's
		' enabled state, tested in the order 8, 4, 128: code 4 replaces the code 8 text, and code
		' 128 appends " (MOTION ENABLED)" and enables the form. Codes 4 and 128 together give "
		' *** OVEN LID OPEN (MOTION ENABLED) ***" with the form enabled. With none of them,
		' IneableStatus stays Nothing and Enabled is left unchanged.
		Select Case AnalysisEngine.singleton.BasePlatform
			Case AnalysisEngine.Equipment_t._5950A, AnalysisEngine.Equipment_t._5950B, AnalysisEngine.Equipment_t._6200, AnalysisEngine.Equipment_t._6200A
				Dim OpenStatus As String
				Dim IneableStatus? As Boolean

				If (From x As DriverMessage In DriverMgr.singleton.WarningMessages Where x.Code = 8UL).Any Then
					OpenStatus = "GLASS LID OPEN"
					IneableStatus = False
				End If
				If (From x As DriverMessage In DriverMgr.singleton.WarningMessages Where x.Code = 4UL).Any Then
					OpenStatus = "OVEN LID OPEN"
					IneableStatus = False
				End If
				If (From x As DriverMessage In DriverMgr.singleton.WarningMessages Where x.Code = 128UL).Any Then
					OpenStatus += " (MOTION ENABLED)"
					IneableStatus = True
				End If

				If Not String.IsNullOrWhiteSpace(OpenStatus) Then
					' Cuts off any earlier suffix starting at " ***", so repeated stops replace
					' the status instead of stacking it.
					Dim index As Integer = Text.IndexOf(" ***")
					If index > -1 Then
						Text = Text.Remove(index)
					End If
					Text += " *** " & OpenStatus & " ***"
				End If

				If IneableStatus IsNot Nothing Then
					Enabled = CBool(IneableStatus)
				End If

		End Select


	End Sub
#End Region

#Region "Event Handlers: EventMgr.PROFILE_ERROR"
	''' <summary>
	''' Control.Invoke runs the handler on the thread that owns the form and blocks the caller until
	''' it returns.
	''' </summary>
	Private Sub ThermalProfiler_ERROR(ByVal e As EventProfileError)
		Invoke(New EventMgr.PROFILE_ERROR_delegate(AddressOf ThermalProfiler_ERROR_Handler), New Object() {e})
	End Sub

	Private Sub ThermalProfiler_ERROR_Handler(ByVal e As EventProfileError)
		Dim ErrMsg = e.Msg
		Dim CloseApp As Boolean
		' A communication error, one that names a COM port or says "communicat...", in any case, is
		' treated as fatal. End stops the process immediately, without running form closing events.
		If System.Text.RegularExpressions.Regex.IsMatch(ErrMsg, "\bCOM\d|communicat", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
			' The platform name loses its underscores, so _5950A appears as "5950A" in the
			' message.
			ErrMsg += Environment.NewLine & Environment.NewLine & "Thermal Profiler and Surface Measurement will now close. Power cycle the " & AnalysisEngine.singleton.BasePlatform.ToString.Replace("_", String.Empty) & " before restarting the software."
			CloseApp = True
		End If

		' The message box is modal, so the user reads the power-cycle instruction before End stops
		' the process.
		MessageBox.Show(ErrMsg, "Profile Execution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		If CloseApp Then
			End
		End If
	End Sub
#End Region

#Region "Event Handlers: EventMgr.PROFILE_STEP"
	''' <summary>
	''' Logs the step index zero-padded to five digits, e.g. 00042, before handing off to the UI
	''' thread.
	''' </summary>
	Private Sub ThermalProfiler_STEP(ByVal e As EventProfileStep)
		LogFile.info("SurfaceMeasurement", "ThermalProfiler_STEP (StepIndex=" & e.Result.StepIndex.ToString("D5") & ")")
		Invoke(New EventMgr.PROFILE_STEP_delegate(AddressOf ThermalProfiler_STEP_Handler), New Object() {e})
	End Sub

	Private Sub ThermalProfiler_STEP_Handler(ByVal e As EventProfileStep)

		If e.GaugeCalculationAttempted Then
			' Rounds elapsed seconds to the nearest multiple of the gauge calculation frequency,
			' with halves away from zero. With a frequency of 10 and 25 s elapsed, 2.5 rounds to
			' 3, giving 30. Elapsed times that round to 0 give 0, which UpdateGaugeTable rejects.
			Dim ProfileTime As Integer = CInt(Math.Round(CDbl(e.Result.ElapsedTime.val_as(units.time.second)) / mProfileGaugesCalculationFrequency, MidpointRounding.AwayFromZero)) * mProfileGaugesCalculationFrequency
			UpdateGaugeTable(e.GaugesUpdated, e.Profile.ProfileGauges, ProfileTime)
		End If

		' The first step of a run puts the output folder in the status bar.
		If e.Result.StepIndex = 0 Then
			Dim SavePath As String
			If tsmiManualMode.Checked Then
				SavePath = RecipeProcessor.singleton.ManualSavePathActual
			Else
				SavePath = RecipeProcessor.singleton.SavePathActual
			End If

			'populate status bar with output path
			tsslOutputPath.Text = Path.ShortenPath(SavePath, 80)
			' Tag keeps the full path; the tooltip is set only when the shortened text differs
			' from it, ignoring case.
			tsslOutputPath.Tag = SavePath
			If tsslOutputPath.Text.ToLower <> tsslOutputPath.Tag.tolower then tsslOutputPath.ToolTipText = tsslOutputPath.Tag
			If Not tsslPowerOutputLimit Is Nothing Then
				' The power limit label becomes clickable unless its text says the limit is per
				' profile.
				If Not tsslPowerOutputLimit.Text.ToLower.Contains("per profile") Then tsslPowerOutputLimit.Enabled = True
			End If
		End If

		' When the cooling control form is open, the first exhaust-power action of the step is
		' pushed to it and to the status bar; CInt rounds, so 37.6 shows as 38%.
		If Not mfrmCoolingControl Is Nothing Then
			Dim pac = (From x In CType(e.Result, InputProfileStep).ProfileActions Where x.Action = ProfileActionValue.EXHAUST_POWER).FirstOrDefault
			If pac IsNot Nothing Then
				mfrmCoolingControl.ExhaustPower = CInt(pac.Value.val)
				tsslExhaustPower.Text = "Exhaust Power: " & CInt(pac.Value.val) & "%"
			End If
		End If

		' A set-temperature step starts a new measurement, so a tab titled with its time and
		' setpoint is added.
		If CType(e.Result, InputProfileStep).ProfileActions.Any(Function(x) x.Action = ProfileActionValue.SET_TEMPERATURE) Then
			'disable the tabcontrol so falling temp values with tabs doesn't work
			Dim SetptTemp As New Single_w_temperature(e.Result.ProcessTemperature)
			' The most recent run name chooses the setpoint shown. "<temperaturesetpoint" uses the
			' first setpoint. "<temperaturenominal" uses the set-temperature action value when it
			' is in Celsius, otherwise the first setpoint. Any other name keeps the process
			' temperature.
			If Not String.IsNullOrWhiteSpace(UserConfiguration.Singleton.RecentProfileRunName(0)) Then
				If UserConfiguration.Singleton.RecentProfileRunName(0).ToLower.Contains("<temperaturesetpoint") Then
					SetptTemp = CType(e.Result, InputProfileStep).Setpoints(0)
				ElseIf UserConfiguration.Singleton.RecentProfileRunName(0).ToLower.Contains("<temperaturenominal") Then
					Dim SetTempAction = (From x In CType(e.Result, InputProfileStep).ProfileActions Where x.Action = ProfileActionValue.SET_TEMPERATURE).First.Value
					If SetTempAction IsNot Nothing AndAlso SetTempAction.unit.name = units.temperature.celsius.name Then
						SetptTemp = New Single_w_temperature(SetTempAction.val, units.temperature.celsius)
					Else
						SetptTemp = CType(e.Result, InputProfileStep).Setpoints(0)
					End If
				End If
			End If

			' For 125.4 s elapsed and a 183.6 °C setpoint, the title reads "125 sec  (184 °C)".
			Dim TabTitle As String = CInt(New Single_w_time(e.Result.ElapsedTime).val_as(units.time.second)).ToString("D0") & " sec  (" & SetptTemp.val_as(units.temperature.celsius).ToString("F0") & " °C)"
			Dim tp As New TabPage(TabTitle)
			TabControl1.TabPages.Add(tp)
			' When tabs follow progress, the camera view returns to its first tab and the new tab
			' is selected, with a placeholder label until data arrives.
			If mTabsFollowProfileProgress Then
				If tabRecipeCameraView IsNot Nothing Then
					tabRecipeCameraView.SelectedIndex = 0
				End If
				Dim lblAcquire As New Label With {.Text = "Acquiring data...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
				tp.Controls.Add(lblAcquire)
				TabControl1.SelectedTab = tp
				'When tab control has one page, the selected index changed event isn't fired, so call event handler
				If TabControl1.TabCount = 1 Then TabControl1_SelectedIndexChanged(Me, EventArgs.Empty)
			End If
			' Tabs stay locked during acquisition; StopProfile re-enables TabControl1.
			TabControl1.Enabled = False
			If tabRecipeCameraView IsNot Nothing Then
				tabRecipeCameraView.Enabled = False
			End If
			' The first tab of a run highlights measurement point 0.
			If TabControl1.TabPages.Count = 1 Then
				HighlightMeasurementPoint(0)
			End If

			' Error band, power limit and pause are blocked while a measurement is acquiring.
			tsslErrorBand.Enabled = False
			If Not tsslPowerOutputLimit Is Nothing Then tsslPowerOutputLimit.Enabled = False
			PauseResumeToolStripMenuItem.Enabled = False
		End If
		' Progress is shown only while analysis is part way through, e.g. 3 of 8 gives "Processing
		' Region 3 of 8"; all three conditions are evaluated because And does not short-circuit.
		If Not pbarAnalysisProgress.Parent Is Nothing And RoiCompleted > 0 And RoiCompleted < RoiTotal Then
			pbarAnalysisProgress.Text = "Processing Region " & CStr(RoiCompleted) & " of " & CStr(RoiTotal)
			pbarAnalysisProgress.Value = RoiCompleted
		End If

		If Not tsslAnalysisQueue Is Nothing Then
			tsslAnalysisQueue.Text = "Analysis Queue = " & RecipeProcessor.singleton.BackLog
		End If
		If Not tsslFilesSaved Is Nothing Then
			tsslFilesSaved.Text = "Files Saved = " & RecipeProcessor.singleton.TotalFilesSaved
		End If

		' Every step produces a data row, and the Repeated flag is passed on to UpdateTable.
		Dim row = OutputProfileStepToDataGridViewRow(e.Result)
		UpdateTable(e.Result.StepIndex, row, e.Result.Repeated)

		' The graph is told whether the run is in manual mode.
		UpdateGraph(e.Result, tsmiManualMode.Checked)

		LogFile.info("SurfaceMeasurement", "ThermalProfiler_STEP_Handler End (StepIndex=" & e.Result.StepIndex.ToString("D5") & ")")
	End Sub
#End Region

#Region "Event Handlers: EventMgr.PROFILE_STOP"
	Private Sub ThermalProfiler_STOP(ByVal e As EventProfileStop)
		' The stop handler runs only while the form is visible, so a hidden form skips StopProfile
		' for that event.
		If Visible Then Invoke(New EventMgr.PROFILE_STOP_delegate(AddressOf ThermalProfiler_STOP_Handler), New Object() {e})
	End Sub

	Private Sub ThermalProfiler_STOP_Handler(ByVal e As EventProfileStop)
		' Keeps the finished output profile on the form.
		myOutputProfile = e.Result
		' At stop, every gauge row is refreshed from the final gauge list.
		UpdateGaugeTable(e.Result.ProfileGauges)

		' Stop reasons not listed show no message but still go through StopProfile.
		Select Case e.StopReason
			Case EventProfileStop.StopReasonValue.FailGaugeLogic
				MessageBox.Show("The profile was stopped due to a Profile Gauge result failure.", "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Case EventProfileStop.StopReasonValue.UserPause
				MessageBox.Show(Me, "Profile stopped.", "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Case EventProfileStop.StopReasonValue.Complete
				MessageBox.Show(Me, "Profile complete.", "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Information)
		End Select
		StopProfile(e.Result)
	End Sub
#End Region

#Region "Event Handlers: EventMgr.PROFILER_STATE_CHANGED"
	Private Sub ThermalProfiler_STATE_CHANGED(ByVal e As EventProfilerStateChanged)
		If Visible Then Invoke(New EventMgr.PROFILER_STATE_CHANGED_delegate(AddressOf ThermalProfiler_STATE_CHANGED_Handler), New Object() {e})
	End Sub

	Private Sub ThermalProfiler_STATE_CHANGED_Handler(ByVal e As EventProfilerStateChanged)
		' The label, graph and data grid accept drops only while no profile is running.
		lblProfileStatus.AllowDrop = Not ThermalProfiler.singleton.IsRunning
		ZedGraphControl1.AllowDrop = Not ThermalProfiler.singleton.IsRunning
		mDataGridView.AllowDrop = Not ThermalProfiler.singleton.IsRunning
		' A running profile locks the File, Tools and Help menus and the summary, and enables
		' pause.
		If ThermalProfiler.singleton.IsRunning Then
			If Not tsslPowerOutputLimit Is Nothing Then
				If Not tsslPowerOutputLimit.Text.ToLower.Contains("per profile") Then tsslPowerOutputLimit.Enabled = True
			End If
			PauseResumeToolStripMenuItem.Enabled = True
			SummaryToolStripMenuItem.Enabled = False
			EnableDropDownItems(FileToolStripMenuItem, False)
			EnableDropDownItems(ToolsToolStripMenuItem, False)
			EnableDropDownItems(HelpToolStripMenuItem, False)
		Else
			If Not tsslPowerOutputLimit Is Nothing Then tsslPowerOutputLimit.Enabled = False
			PauseResumeToolStripMenuItem.Enabled = False
			tsslErrorBand.Enabled = False
			SummaryToolStripMenuItem.Enabled = True
			EnableDropDownItems(FileToolStripMenuItem, True)
			EnableDropDownItems(ToolsToolStripMenuItem, True)
			EnableDropDownItems(HelpToolStripMenuItem, True)
			' When the profiler is idle, the part tracking form is re-enabled if part tracking is
			' available.
			If PartTrackingAvailable Then
				Globals.singleton.PartTrackingForm.FunctionalityEnabled = True
			End If
		End If
	End Sub
#End Region

#Region "LoadGaugeTable"
	Private Sub LoadGaugeTable(ByVal ProfileGauges As ProfileGaugeList)

		Dim Rows As New List(Of DataGridViewRow)
		Dim ShowNameColumn As Boolean
		' Row index equals gauge index, which the UpdateGaugeTable overloads depend on.
		For Index As Integer = 0 To ProfileGauges.Count - 1
			Dim row As New DataGridViewRow

			Dim Items(dgvProfileGauges.Columns.Count - 1) As Object
			For Each item In Items
				Dim cellText As String = String.Empty
			Next
			row.CreateCells(dgvProfileGauges, Items)

			'populate the index column
			row.Cells(dgvProfileGauges.Columns("colIndex").Index).Value = (Index + 1)

			'populate the thermocouple column
			row.Cells(dgvProfileGauges.Columns("colTC").Index).Value = ProfileGauges(Index).Thermocouple.ToString

			'use the FromCamelCase extension from Stringextensions to add spaces to camelCase strings
			row.Cells(dgvProfileGauges.Columns("colGauge").Index).Value = ProfileGauges(Index).Gauge_Name.FromCamelCase & " (" & ProfileGauges(Index).Unit.abbr & ")"

			' The name column is shown only if at least one gauge has a non-blank name.
			If Not String.IsNullOrWhiteSpace(ProfileGauges(Index).Name) Then
				ShowNameColumn = True
				row.Cells(dgvProfileGauges.Columns("colName").Index).Value = ProfileGauges(Index).Name
			End If

			' The gauge's text form is split on commas, and fields 3, 4 and 5 fill the input
			' parameters, criteria and criteria qualifier, so it needs at least six fields. A
			' qualifier of "none", in any case, is left out.
			Dim str = ProfileGauges(Index).ToString.Split(","c)
			'populate the inputparameters column
			row.Cells(dgvProfileGauges.Columns("colInputParameters").Index).Value = (str(3))

			'populate the passing criteria column
			row.Cells(dgvProfileGauges.Columns("colPassingCriteria").Index).Value = str(4)
			If str(5).ToLower <> "none" Then
				row.Cells(dgvProfileGauges.Columns("colPassingCriteria").Index).Value = str(4) & " (" & str(5) & ")"
			End If

			row.Cells(dgvProfileGauges.Columns("colGaugeValue").Index).Value = String.Empty

			'For data logging, there is no result
			If ProfileGauges(Index).Logic = ProfileGauge.LogicValue.none Then
				' Data-logging gauges have no pass/fail logic, so the result cell is grayed and
				' left empty.
				row.Cells(dgvProfileGauges.Columns("colGaugeResult").Index).Style.BackColor = Color.LightGray
			Else
				'populate the gauge result column
				row.Cells(dgvProfileGauges.Columns("colGaugeResult").Index).Value = String.Empty
			End If

			'There is no PWI if the gauge is for data logging
			If ProfileGauges(Index).NominalResult.unit.is_none Then
				' A gauge whose nominal result has no unit has no PWI, so that cell is grayed.
				row.Cells(dgvProfileGauges.Columns("colGaugePWI").Index).Style.BackColor = Color.LightGray
			Else
				'populate the PWID50 column
				row.Cells(dgvProfileGauges.Columns("colGaugePWI").Index).Value = String.Empty
			End If

			' ActiveThermocouple holds zero-based indexes, while thermocouple numbers start at 1,
			' so thermocouple 3 is checked as 2.
			If Not UserConfiguration.Singleton.ActiveThermocouple.Contains(CInt(ProfileGauges(Index).Thermocouple) - 1) Then
				'set the background color to light gray for the cells for the rows that correspind to inactive thermocouples
				For Each cell As DataGridViewCell In row.Cells
					' An inactive thermocouple grays the whole row and marks its value Invalid
					' with a tooltip.
					cell.Style.BackColor = Color.LightGray
				Next

				'set the status column value to "Invalid" for the row that correspond
				row.Cells(dgvProfileGauges.Columns("colGaugeValue").Index).Value = ProfileGauge.PassFailValue.Invalid.ToString
				row.Cells(dgvProfileGauges.Columns("colGaugeValue").Index).ToolTipText = "Thermocouple not active."
			End If

			Rows.Add(row)

		Next

		' Rows are built in a list first and then replace the grid contents in one AddRange.
		dgvProfileGauges.Columns("colName").Visible = ShowNameColumn
		dgvProfileGauges.Rows.Clear()
		dgvProfileGauges.Rows.AddRange(Rows.ToArray)

		'Use rows height and data grid view column heights to set the height of the data grid view so the gauge
		'table and data table are adjusted evenly
		Dim rowsHeight As Integer = dgvProfileGauges.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + dgvProfileGauges.ColumnHeadersHeight + 2
		' The gauge grid is capped at seven rows. With a 22-pixel row and a 25-pixel header the
		' cap is 22*7+25+2 = 181, so ten rows (245) are cut to 181 and room is kept for a vertical
		' scroll bar.
		Dim templateHeight As Integer = (Me.dgvProfileGauges.RowTemplate.Height * 7) + dgvProfileGauges.ColumnHeadersHeight + 2

		Dim barWidth As Integer = 0
		If rowsHeight > templateHeight Then
			rowsHeight = templateHeight
			barWidth = System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
		End If
		'adjust width of the gauge column so that there are no empty spaces to the right of the criteria
		'column when the vertical scroll bar isn't present
		Dim columnWidths As Integer = dgvProfileGauges.Columns.GetColumnsWidth(DataGridViewElementStates.Visible) + 2
		' The gauge column absorbs the remaining width, minus any scroll bar and borders, so no
		' blank strip is left right of the last column.
		dgvProfileGauges.Columns("colGauge").Width += dgvProfileGauges.Width - barWidth - columnWidths - 3
		' The splitter is placed so the panel after it is rowsHeight plus 4 pixels tall.
		mSplcDataGridViews.SplitterDistance = mSplcDataGridViews.Height - rowsHeight - 4

	End Sub
#End Region

#Region "PWIcolor"
	''' <summary>
	''' Maps a PWI percentage to a color, ignoring its sign, from light green at 0 toward yellow at
	''' 100; magnitudes over 100 throw. Green is always 255. For 50%, red is 144+111*0.5, which CInt
	''' rounds to 200, and blue is 144-72 = 72. For 0% the color is (144,255,144), and for 100% it
	''' is (255,255,0).
	''' </summary>
	Private Function PWIcolor(ByVal PWIpercent As Integer) As Color

		Dim ScaleFactor As Single
		Dim AbsPercent As Integer = Math.Abs(PWIpercent)
		If AbsPercent > 100 Then Throw New Exception("PWIpercent (" & PWIpercent & "%) cannot be outside the range of +/-100%.")
		ScaleFactor = AbsPercent / 100

		Dim BaseColor As Color = Color.LightGreen 'since 10.0 this is full green. Same as the Minimize color in clsGaugeResult.

		Dim intNewR As Integer = CInt(Math.Min(BaseColor.R + ((255 - BaseColor.R) * ScaleFactor), 255))
		Dim intNewG As Integer = Math.Min(BaseColor.G + (255 - BaseColor.G), 255)
		Dim intNewB As Integer = CInt(Math.Min(BaseColor.B - BaseColor.B * ScaleFactor, 255))

		Return Color.FromArgb(intNewR, intNewG, intNewB)

	End Function
#End Region

#Region "UpdateGaugeTable"
	''' <summary>
	''' Refreshes every gauge row from the list with the timed flag off and a time of -1, as used at
	''' profile stop.
	''' </summary>
	Private Sub UpdateGaugeTable(ByVal ProfileGauges As ProfileGaugeList)

		For Index As Integer = 0 To ProfileGauges.Count - 1
			UpdateGaugeResultCell(Index, ProfileGauges(Index), False, -1)
		Next
	End Sub
#End Region

#Region "UpdateGaugeTable"
	Private Sub UpdateGaugeTable(ByVal IndicesToUpdate As List(Of Integer), ByVal ProfileGauges As ProfileGaugeList, ByVal UpdateTime As Integer)
		' Only the listed indexes are refreshed, at the given time in seconds. A time below 1
		' throws, and indexes outside the grid's rows are skipped.
		If UpdateTime < 1 Then Throw New Exception("UpdateTime cannot be less than 1.")
		For Each Index In IndicesToUpdate
			If (Index < 0) Or (Index >= dgvProfileGauges.RowCount) Then Continue For
			'note that Index = row index and row count starts at 1 and row index starts at 0
			UpdateGaugeResultCell(Index, ProfileGauges(Index), True, UpdateTime)
		Next

	End Sub
#End Region


End Class
