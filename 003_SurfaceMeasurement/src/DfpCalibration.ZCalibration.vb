' Defines part of the DfpCalibration wizard: a setup panel that detaches the handlers on its gain,
' exposure and optics height offset controls when disposed, and zCalibration, which runs the Z
' height calibration. zCalibration builds its own status panel and a minimal one-ROI recipe in its
' constructor. Start then attaches the displacement filters, records the stage's start position
' and height metadata, and launches a BackgroundWorker. MeasurementHeights (at least three) and
' LRes must be assigned before Start. SetStageHeight and GetStageHeight move and read the Z axis,
' either absolutely from the position captured in Start or relatively through the part motion
' driver.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.License
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports Microsoft.VisualBasic.CompilerServices
Imports MouseKeyboardActivityMonitor.WinApi
Imports VelmeRel

Partial Public Class DfpCalibration
	Implements IDisposable

	Partial Private Class zCalibrationSetup
		Inherits WizardPanel

		''' <summary>
		''' Gain and exposure each have a numeric box and a track bar; both numeric boxes share the
		''' nud_ handlers, and Dispose detaches them.
		''' </summary>
		Private nudGain As NumericUpDown

		Private nudExposure As NumericUpDown

		Private tbarGain As TrackBar

		Private tbarExposure As TrackBar

		''' <summary>
		''' The optics height offset box uses its own handler set instead of the shared nud_
		''' handlers.
		''' </summary>
		Private nudOpticsHeightOffset As NumericUpDown

		''' <summary>
		''' Detaches every handler on the five controls so they no longer call back into this panel.
		''' The base WizardPanel dispose runs last, after the handlers are gone.
		''' </summary>
		Public Overloads Sub Dispose()
			RemoveHandler nudGain.Enter, New EventHandler(AddressOf nud_Enter)
			RemoveHandler nudGain.TextChanged, New EventHandler(AddressOf nud_TextChanged)
			RemoveHandler nudGain.Validating, New System.ComponentModel.CancelEventHandler(AddressOf nud_Validating)
			RemoveHandler nudGain.KeyDown, New KeyEventHandler(AddressOf nud_KeyDown)
			RemoveHandler tbarGain.ValueChanged, New EventHandler(AddressOf tbarGain_ValueChanged)
			RemoveHandler nudExposure.Enter, New EventHandler(AddressOf nud_Enter)
			RemoveHandler nudExposure.TextChanged, New EventHandler(AddressOf nud_TextChanged)
			RemoveHandler nudExposure.Validating, New System.ComponentModel.CancelEventHandler(AddressOf nud_Validating)
			RemoveHandler nudExposure.KeyDown, New KeyEventHandler(AddressOf nud_KeyDown)
			RemoveHandler tbarExposure.ValueChanged, New EventHandler(AddressOf tbarExposure_ValueChanged)
			RemoveHandler nudOpticsHeightOffset.Enter, New EventHandler(AddressOf nudOpticsHeightOffset_Enter)
			RemoveHandler nudOpticsHeightOffset.TextChanged, New EventHandler(AddressOf nudOpticsHeightOffset_TextChanged)
			RemoveHandler nudOpticsHeightOffset.Validating, New CancelEventHandler(AddressOf nudOpticsHeightOffset_Validating)
			RemoveHandler nudOpticsHeightOffset.KeyDown, New KeyEventHandler(AddressOf nudOpticsHeightOffset_KeyDown)

			MyBase.Dispose()
		End Sub

		''' <summary>
		''' Percent is passed as a Single. The gain delegate below has the same signature.
		''' </summary>
		Public Delegate Sub ExposureChangedEventHandler(sender As Object, ByVal Percent As Single)

		Public Delegate Sub GainChangedEventHandler(sender As Object, ByVal Percent As Single)

	End Class

	Partial Private Class zCalibration

		''' <summary>
		''' Created with the task and exposed read-only through VolumetricCalibration.
		''' </summary>
		Private mVolumetricCalibration As New VelmeRel.Algorithms.VolumetricCalibration
		Private mBackgroundWorker As BackgroundWorker

		Private mProgressBar As VelmeRel.Controls.AdvancedProgressBar
		Private lblPostMeasurementInstruction As Label
		Private chkSaveCalibrationMeasurements As CheckBox

		Private txtDetails As TextBox

		Private mPanel As Panel
		Private CalibrationAkxRecipe As akx_recipe
		Private CalibrationAnalysisRecipe As AnalysisRecipe
		Private CalibrationRoi As ROI
		Public Event Complete As CompleteEventHandler

		''' <summary>
		''' Filled only by the MeasurementHeights setter, which sorts the heights ascending by
		''' millimeters. Start refuses to run while this list is empty.
		''' </summary>
		Private mStageHeightsFromNominal As New List(Of Single_w_length) 'Ordered by nearest and most negative first
		''' <summary>
		''' Position tracked for equipment that moves relatively. It starts at 0 mm and is replaced
		''' after each move in SetStageHeight.
		''' </summary>
		Private _stageHeight As New Single_w_length(NewSingle:=0.0, NewUnit:=length.millimeter)

		''' <summary>
		''' Sorted copies of the assigned heights. ToString reads them, so MeasurementHeights must
		''' be set before serializing.
		''' </summary>
		Private mMeasurementHeights As List(Of Single_w_length) ' To be Set before use.
		''' <summary>
		''' Cancel empties this list.
		''' </summary>
		Private mCalibrationMeasurements As New List(Of akx_disp)

		Private CalibrationTestAnalysisRecipe As AnalysisRecipe
		Private CalibrationTestAkxRecipe As akx_recipe
		Private CalibrationTestRoi As ROI
		Private mCalibrationTestCoplanarity As AnalysisGaugeResult
		Private mCalibrationTest As akx_disp
		Private mCalibrationTestPassed As Boolean
		''' <summary>
		''' Captured in Start for the Misumi-axis equipment types. SetStageHeight adds each
		''' requested height to this value to get an absolute target.
		''' </summary>
		Private mMotionSystemInitialPosition As Single_w_length


		''' <summary>
		''' Create a new calibration task object with default settings.
		''' </summary>
		Public Sub New()
			'Set default calibration parameters
			mOrder = 2
			' These defaults satisfy the property setters' rules: the order is at least 1, the
			' settle time is not negative, and the kernel size of 45 is odd and at least 3.
			mMotionSettleTime = New Single_w_time(NewSingle:=250, NewUnit:=units.time.millisecond)
			mSmoothIterations = 3
			mSmoothingKernelSize = 45

			'Setup progrss bar
			mBackgroundWorker = New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}

			'create custom control panel
			mPanel = New Panel
			mPanel.Size = New Size(445, 225)

			'Add status progress bar
			mProgressBar = New VelmeRel.Controls.AdvancedProgressBar
			' With a 445 px panel, the bar is 417 px wide and starts at x = 222.5 - 208.5 = 14,
			' leaving 14 px on each side.
			mProgressBar.Width = mPanel.Width - 28
			mProgressBar.Location = New Point(mPanel.Width / 2 - mProgressBar.Width / 2, 30)
			mProgressBar.ValueDisplayFormat = VelmeRel.Controls.AdvancedProgressBar.ValueDisplayFormatValue.Percentage
			mProgressBar.ValuePrefix = String.Empty
			mProgressBar.ValueSuffix = String.Empty
			mProgressBar.ValueVisible = False

			mPanel.Controls.Add(mProgressBar)

			'Add label for post-measurement wait
			lblPostMeasurementInstruction = New Label
			lblPostMeasurementInstruction.Text = "Press NEXT to accept and save calibration results."
			lblPostMeasurementInstruction.AutoSize = True
			mPanel.Controls.Add(lblPostMeasurementInstruction)
			' Centered horizontally and placed 4 px above the progress bar's top edge. It is
			' hidden until a measurement finishes.
			lblPostMeasurementInstruction.Location = New Point(mPanel.Width / 2 - lblPostMeasurementInstruction.Width / 2, mProgressBar.Top - 4)
			lblPostMeasurementInstruction.Visible = False

			'Add save calibration measurements toggle
			chkSaveCalibrationMeasurements = New CheckBox
			chkSaveCalibrationMeasurements.AutoSize = True
			chkSaveCalibrationMeasurements.Text = "Include individual calibration measurements"
			mPanel.Controls.Add(chkSaveCalibrationMeasurements)
			chkSaveCalibrationMeasurements.Location = New Point(mPanel.Width / 2 - chkSaveCalibrationMeasurements.Width / 2, lblPostMeasurementInstruction.Bottom + 6)
			chkSaveCalibrationMeasurements.Visible = False

			'Details window
			txtDetails = New TextBox
			txtDetails.ScrollBars = ScrollBars.Vertical
			txtDetails.Multiline = True
			txtDetails.Size = New Size(mProgressBar.Width, 120)
			' Same width as the progress bar and placed 20 px below it, so the two share left and
			' right edges.
			txtDetails.Location = New Point(mPanel.Width / 2 - txtDetails.Width / 2, mProgressBar.Bottom + 20)
			mPanel.Controls.Add(txtDetails)

			'=====================================================================================
			'Recipe setup.

			CalibrationAkxRecipe = New akx_recipe


			'Reset spoiling / re-use variables in RecipeProcessor
			RecipeProcessor.singleton.TrackedPartsGroup = String.Empty
			' RecipeProcessor is a shared singleton, so these values are cleared before the
			' calibration recipe is used.
			RecipeProcessor.singleton.BaselineOccurrence.Clear()
			RecipeProcessor.singleton.SkipRecipeAnalysis = False
			RecipeProcessor.singleton.PartTracker = Nothing

			'We don't want add-ons or special processing sceanarios like surface warpage or baselining.
			'The fabricated recipe just gets the displacement grids which can be easily fed into ComputePlaneStats
			CalibrationAnalysisRecipe = New AnalysisRecipe
			' The ROI is the recipe's only child. Its displacement filters are rebuilt in each
			' Start call.
			CalibrationRoi = New ROI("ROI")
			CalibrationAnalysisRecipe.Children.Add(CalibrationRoi)
			CalibrationAkxRecipe = New akx_recipe
			' The analysis recipe is attached as the OnDemand recipe of the acquisition recipe.
			CalibrationAkxRecipe.OnDemand = CalibrationAnalysisRecipe

		End Sub

		''' <summary>
		''' Return the serialized version of this object.
		''' </summary>
		Public Overrides Function ToString() As String
			'========================================================================
			'Serialize calibration profile into a string
			Dim strSerialized = "# Calibration Order" & vbNewLine
			' For example, order 2 with heights -0.1, 0 and 0.1 mm gives the lines "# Calibration
			' Order", "2", "# Stage Heights (microns)", "-100", "0" and "100".
			strSerialized &= mOrder & vbNewLine
			strSerialized &= "# Stage Heights (microns)" & vbNewLine
			For Idx = 0 To mMeasurementHeights.Count - 1
				strSerialized &= mMeasurementHeights(Idx).val_as(units.length.micron).ToString & vbNewLine
			Next
			Return strSerialized
		End Function

		''' <summary>
		''' Interactive UI control for use in the surface measurement wizard.
		''' </summary>
		Public ReadOnly Property Control() As Panel
			Get
				Return mPanel
			End Get
		End Property

		''' <summary>
		''' Begin the calibration process given current settings.
		''' </summary>
		Public Sub Start()
			' Both checks must pass before any UI or motion state changes. The first one fails
			' until the MeasurementHeights setter has run.
			If mStageHeightsFromNominal.Count = 0 Then Throw New Exception("StageHeightsFromNominal must be assigned before calling Start.")
			If mLRes Is Nothing Then Throw New Exception("LRes must be assigned before calling Start.")

			'========================================================================
			'Reset progress indicators
			'These things will get re-enabled when appropriate
			lblPostMeasurementInstruction.Visible = False
			chkSaveCalibrationMeasurements.Visible = False
			txtDetails.Clear()
			mProgressBar.Text = String.Empty
			mProgressBar.Value = 0
			mProgressBar.Visible = True

			'Add filters
			CalibrationRoi.LocalDisplacementFilters.Clear()

			'Setup Camera Distortion Map
			If Not VelmeRel.Engine.ConfigMgr.singleton.XYCalibration Is Nothing Then
				' When an XY calibration exists, the undistort map rendered against black becomes
				' a mask filter. It is added first in the filter list, ahead of the blur filters.
				Dim distortionMap = VelmeRel.Engine.ConfigMgr.singleton.XYCalibration.UndistortMap(Color.Black)
				CalibrationRoi.LocalDisplacementFilters.Add(New VelmeRel.Algorithms.Filters.MaskFilter(New VelmeRel.Algorithms.akx_mask(distortionMap, Color.Black, akx_mask.ColorDef.Black)))
			End If

			' With the defaults, this adds three 45-pixel Gaussian blur filters. Setting
			' SmoothIterations to 0 adds none.
			If mSmoothIterations > 0 And mSmoothingKernelSize > 0 Then
				For iIteration = 0 To mSmoothIterations - 1
					CalibrationRoi.LocalDisplacementFilters.Add(New VelmeRel.Algorithms.Filters.GaussianBlurFilter(mSmoothingKernelSize))
				Next
			End If

			Dim config As New Dictionary(Of String, String)
			Select Case AnalysisEngine.singleton.Equipment
				Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.THERMAL_DFP, AnalysisEngine.Equipment_t.DFS, AnalysisEngine.Equipment_t.ALPHA_STATION, AnalysisEngine.Equipment_t.UNIVERSAL
					mMotionSystemInitialPosition = New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, length.millimeter)
					' The current position is formatted with "F2" and parsed back, so 12.3456 mm
					' is recorded as a sample height of 12.35 mm.
					config.Add(AcquisitionInfo.PropertyName.SampleHeight.ToString(), New Single_w_length(CSng(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition.ToString("F2")), length.millimeter).ToString)
					RecipeProcessor.singleton.MetadataOverrideGlobal = config
			End Select

			If config.Keys.Count > 0 Then
				RecipeProcessor.singleton.MetadataOverrideGlobal = config
			End If

			' The handlers are attached and then the work runs asynchronously; Start returns
			' without waiting for it to finish.
			AddHandler mBackgroundWorker.DoWork, AddressOf mBackgroundWorker_DoWork
			AddHandler mBackgroundWorker.ProgressChanged, AddressOf mBackgroundWorker_ProgressChanged
			AddHandler mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
			mBackgroundWorker.RunWorkerAsync()

		End Sub


		''' <summary>
		''' Reset all user interface elements (progress / details) to empty / default.
		''' </summary>
		Public Sub Reset()
			'========================================================================
			'Reset progress indicators
			'These things will get re-enabled when appropriate
			lblPostMeasurementInstruction.Visible = False
			chkSaveCalibrationMeasurements.Visible = False
			txtDetails.Clear()
			mProgressBar.Text = String.Empty
			mProgressBar.Value = 0
			' Unlike Start, Reset leaves the progress bar hidden.
			mProgressBar.Visible = False

		End Sub

		''' <summary>
		''' Clear the content of the details window.  This is typically called before the repetition of
		''' a measurement.  The details expose a history of steps taken (and errors encountered)
		''' </summary>
		Public Sub ClearDetails()
			txtDetails.Clear()
		End Sub

		Private mStartOffset As New Single_w_length(0, length.millimeter)
		''' <summary>
		''' Units (x or y offset relative to first position, second position, etc.)
		''' </summary>
		Public Property StartOffset() As Single_w_length
			Get
				' Returns a copy, so callers cannot change the stored offset.
				Return New Single_w_length(mStartOffset)
			End Get
			Set(ByVal Value As Single_w_length)
				If Value Is Nothing Then Throw New Exception("StartOffset cannot be null.")
				If Value.unit.is_none Then Throw New Exception("StartOffset unit cannot be 'NONE'.")
				' The millimeter value is multiplied by 100 and its text is checked for a decimal
				' point. For example, 1.25 mm becomes 125 and is accepted, while 1.255 mm becomes
				' 125.5 and is rejected.
				If (Value.val_as(VelmeRel.Utility.units.length.millimeter) * 100).ToString.IndexOf(".") > -1 Then Throw New Exception("Invalid StartOffset (" & CType(Value.val_as(VelmeRel.Utility.units.length.millimeter), String) & "mm): value contains more than two significant digits past the decimal.")
				mStartOffset = New Single_w_length(Value)
				' The stored copy is set to millimeters no matter which non-NONE unit was
				' supplied.
				mStartOffset.unit = units.length.millimeter
			End Set
		End Property

		Private mLRes As SizeF_w_length
		''' <summary>
		''' Lateral resolution (um/pix)
		''' </summary>
		Public Property LRes() As SizeF_w_length
			Get
				' Returns Nothing while unassigned, which Start rejects; otherwise it returns a
				' copy.
				If mLRes Is Nothing Then Return Nothing Else Return New SizeF_w_length(mLRes)
			End Get
			Set(ByVal Value As VelmeRel.Utility.SizeF_w_length)
				If Value Is Nothing Then Throw New Exception("LRes cannot be null.")
				If Value.unit.is_none Then Throw New Exception("LRes unit cannot be 'NONE'.")
				mLRes = New SizeF_w_length(Value)
				' Like StartOffset, the stored copy's unit is set to millimeters.
				mLRes.unit = units.length.millimeter
			End Set
		End Property

		Public ReadOnly Property VolumetricCalibration() As VelmeRel.Algorithms.VolumetricCalibration
			Get
				Return mVolumetricCalibration
			End Get
		End Property
		Public ReadOnly Property CalibrationMeasurements() As List(Of VelmeRel.Algorithms.akx_disp)
			Get
				Return mCalibrationMeasurements
			End Get
		End Property
		Public ReadOnly Property CalibrationTest() As VelmeRel.Algorithms.akx_disp 'Typically the first measurement
			Get
				Return mCalibrationTest
			End Get
		End Property
		Public ReadOnly Property CalibrationTestCoplanarity() As VelmeRel.Recipe.AnalysisGaugeResult
			Get
				Return mCalibrationTestCoplanarity
			End Get
		End Property

		''' <summary>
		''' Save individual measurements associated with this calibration task at the completion (pass or fail) of the 
		''' calibration operation.
		''' </summary>
		Public Property SaveCalibrationMeasurements() As Boolean
			Get
				' There is no separate field; the value is read from and written to the checkbox
				' shown after measurement.
				Return chkSaveCalibrationMeasurements.Checked
			End Get
			Set(ByVal Value As Boolean)
				chkSaveCalibrationMeasurements.Checked = Value
			End Set
		End Property

		Private mOrder As Integer
		''' <summary>
		''' Calibration Order.  The number of calibration planes which will be measured at each set point.
		''' </summary>
		Public Property Order() As Integer
			Get
				Return mOrder
			End Get
			Set(ByVal Value As Integer)
				' Zero and negative values are rejected, so at least one plane is used.
				If Value < 1 Then Throw New Exception("Order cannot be less than 1.")
				mOrder = Value
			End Set
		End Property

		Private mMotionSettleTime As Single_w_time
		''' <summary>
		''' Related to vibration.  If Z stage does not stop immediately after a move, this property specifies a time to wait after
		''' a move before accepting a measurement.  If dampening assembly is used or Z stage is quiet, this can be set to zero.
		''' </summary>
		Public Property MotionSettleTime() As Single_w_time
			Get
				Return mMotionSettleTime
			End Get
			Set(ByVal Value As Single_w_time)
				' Nothing and negative times are rejected. Zero is allowed and means no wait.
				If Value Is Nothing OrElse Value.val_as(time.millisecond) < 0 Then Throw New Exception("MotionSettleTime cannot be less than zero.")
				mMotionSettleTime = New Single_w_time(Value)
			End Set
		End Property

		Private mSmoothIterations As Integer
		Public Property SmoothIterations() As Integer
			Get
				Return mSmoothIterations
			End Get
			Set(ByVal Value As Integer)
				' Zero is accepted and makes Start add no blur filters.
				If Value < 0 Then Throw New Exception("SmoothIterations cannot be less than 0.")
				mSmoothIterations = Value
			End Set
		End Property

		Private mSmoothingKernelSize As Integer
		Public Property SmoothingKernelSize() As Integer
			Get
				Return mSmoothingKernelSize
			End Get
			Set(ByVal Value As Integer)
				If Value < 3 Then Throw New Exception("SmoothingKernelSize cannot be less than 3.")
				' For example, 4 is rejected here, while 5 and the default 45 are accepted.
				If Value Mod 2 <> 1 Then Throw New Exception("SmoothingKernelSize must be odd.")
				mSmoothingKernelSize = Value
			End Set
		End Property

		Public Property MeasurementHeights() As List(Of Single_w_length)
			Get
				Return mMeasurementHeights
			End Get
			Set(ByVal Value As List(Of Single_w_length))
				If Value Is Nothing Then Throw New Exception("MeasurementHeights cannot be null")
				' At least three heights are required. A list such as {0.2, -0.2, 0} mm is stored
				' as -0.2, 0, 0.2 in both internal lists, each element copied.
				If Value.Count < 3 Then Throw New Exception("MeasurementHeights list must contain at least 3 elements.")
				mMeasurementHeights = New List(Of Single_w_length)
				Dim OrderedList = (From Elem In Value Order By Elem.val_as(length.millimeter)).ToList
				mStageHeightsFromNominal.Clear()
				For Each Elem In OrderedList
					mMeasurementHeights.Add(New Single_w_length(Elem))
					mStageHeightsFromNominal.Add(New Single_w_length(Elem))
				Next
			End Set
		End Property

		Public Sub Cancel()
			' Only requests cancellation; the worker keeps running until it checks
			' CancellationPending. The collected measurements are discarded immediately.
			mBackgroundWorker.CancelAsync()
			mCalibrationMeasurements.Clear()
		End Sub

		Private Sub CheckCancel(ByVal worker As BackgroundWorker)
			If worker.CancellationPending Then
				' Turns a pending cancellation into an OperationCanceledException, so a caller
				' that invokes this between steps stops at that point.
				Throw New System.OperationCanceledException
			End If
		End Sub

		Private Sub SetStageHeight(ByVal Height As Single_w_length)
			'------------------------------------------------------------------
			'Raises and lowers the Z stage to the reference heights.
			'Measurements are taken at these heights, and used to create
			'a calibration polynomial.
			'------------------------------------------------------------------
			Select Case AnalysisEngine.singleton.Equipment
				Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.THERMAL_DFP, AnalysisEngine.Equipment_t.DFS, AnalysisEngine.Equipment_t.ALPHA_STATION, AnalysisEngine.Equipment_t.UNIVERSAL
					' The target is absolute: a start position of 10.00 mm and a Height of -0.5 mm
					' gives a move to 9.50 mm. This depends on Start having set
					' mMotionSystemInitialPosition.
					Dim absHeight = New Single_w_length(mMotionSystemInitialPosition.val_as(units.length.millimeter) + Height.val_as(units.length.millimeter), units.length.millimeter)
					If LicenseCheck.VelmeRel_Internal_License = True Then
						' With the internal license, the move is issued with three extra numeric
						' arguments; otherwise the single-argument overload is used.
						Globals.Singleton.SingleAxisMisumi.MoveTo(absHeight, 12, 100, 50)
					Else
						Globals.Singleton.SingleAxisMisumi.MoveTo(absHeight)
					End If


				Case Else
					' The move is relative to the last height requested here. From 0 µm to 200 µm
					' moves 200 µm; then going to -200 µm moves -400 µm.
					Dim Dist = New Single_w_length(NewSingle:=Height.val_as(units.length.micron) - _stageHeight.val_as(units.length.micron), NewUnit:=units.length.micron)
					DriverMgr.singleton.drv_part_motion.move_farther(Dist, New Single_w_length(30, units.length.mil))
					_stageHeight = New Single_w_length(Height)
			End Select
		End Sub


		Private Function GetStageHeight() As Single_w_length
			'------------------------------------------------------------------
			'Gets the current Z stage reference height.
			'------------------------------------------------------------------
			Select Case AnalysisEngine.singleton.Equipment
				Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.THERMAL_DFP, AnalysisEngine.Equipment_t.DFS, AnalysisEngine.Equipment_t.ALPHA_STATION, AnalysisEngine.Equipment_t.UNIVERSAL
					' Returns the axis's absolute position in millimeters, not the offset from the
					' start position that SetStageHeight takes.
					Return New Single_w_length(Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition, length.millimeter)

				Case Else
					' Other equipment reports the driver's absolute position rather than the
					' tracked _stageHeight.
					Return (DriverMgr.singleton.drv_part_motion.abs_pos)
			End Select
		End Function

	End Class

End Class
