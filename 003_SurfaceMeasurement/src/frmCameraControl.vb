' Builds and runs a floating camera-control window. It turns percentage settings for exposure, a
' second exposure, gain and frame rate into camera driver properties, and saves most of them to
' the user configuration. The constructor builds every control in code and picks which groups
' exist from the equipment type, the internal license and the camera's global properties, so later
' members test the optional controls for Nothing. Each numeric box and its track bar mirror each
' other on a 0-100 percent scale, with the track bar holding tenths (0-1000), and user edits flow
' through the Validating or track bar handlers into UpdateExposure, UpdateExposure2 or the gain
' property writes, which update the driver and raise BrightnessParameterUpdated.
' BrightnessParameter_ScaleFactor both returns the percent-to-driver factor and caches the
' camera's exposure limits in shared fields that ExposureTime reads, so it has to be read before
' ExposureTime gives meaningful times.
Imports VelmeRel
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.License
Imports VelmeRel.Recipe

Public Class frmCameraControl
  ''' <summary>
  ''' Raised after each exposure change. It carries the first exposure percent and, only in
  ''' left/right front/back camera grouping, the second exposure percent; otherwise the second
  ''' argument is Nothing.
  ''' </summary>
  Public Event BrightnessParameterUpdated(sender As Object, Percent As Single, Percent2 As Single?)
  Public Delegate Sub EngineEventDelegate(ByVal Param As IEvent)

#Region "Exposure Related"
#Region "Fields"
  ''' <summary>
  ''' Value a numeric box held when it gained focus. It is shared by nudExposure, nudExposure2 and
  ''' nudGain, so it only describes whichever of them was entered last, and Validating compares
  ''' against it to skip re-applying an unchanged value.
  ''' </summary>
  Private WorkingNumericUpDownValue As Decimal
  Private mHideOnClose As Boolean
  Private mCameraOwner As frmCamera
  Private mDICcamerasOwner As frmDICcameras
  Private mDICcameraOwner As frmDICcameras
  Private mDFPcamerasOwner As frmDFPCamera
  ''' <summary>
  ''' Camera limits cached by BrightnessParameter_ScaleFactor and read by ExposureTime. They are
  ''' shared across all instances and stay zero until that property has been read once.
  ''' </summary>
  Private Shared mCameraMinimumExposureTime As Integer
  Private Shared mCameraMaximumExposureTime As Integer
  Private Shared mCameraMaximumAllowableExposureTime As Integer
#End Region
#Region "Controls"
  Private grpHighlightPixels As GroupBox
  Private chkSaturated As CheckBox
  Private chkDark As CheckBox
  Private chkApplyXYCalibration As CheckBox
  Private chkShowRestrictedPixels As CheckBox
  Private grpExposure As GroupBox
  Private nudExposure As NumericUpDown
  Private tbarExposure As TrackBar
  Private lblExposureMs As Label
  Private grpExposure2 As GroupBox
  Private nudExposure2 As NumericUpDown
  Private tbarExposure2 As TrackBar
  Private lblExposure2Ms As Label
  ''' <summary>
  ''' Last percentages sent to the driver by UpdateExposure and UpdateExposure2; both are reported
  ''' together in BrightnessParameterUpdated.
  ''' </summary>
  Private mPercentExposure As Single
  Private mPercentExposure2 As Single
  Private grpGain As GroupBox
  Private nudGain As NumericUpDown
  Private tbarGain As TrackBar
  Private grpDualExposure As VelmeRel.Controls.CheckedGroupBox
  Private lblExposure1 As Label
  Private btnShowExposure1 As Button
  Private btnSetExposure1 As Button
  Private lblExposure2 As Label
  Private btnShowExposure2 As Button
  Private btnSetExposure2 As Button
  ''' <summary>
  ''' Stored dual-exposure percentages. The constructor sets them to 25 and 75 when it builds the
  ''' dual exposure panel, and the setters keep mExposure1 below mExposure2.
  ''' </summary>
  Private mExposure1 As Single
  Private mExposure2 As Single
  Private StatusStrip1 As StatusStrip
  Private tsslExposureTimeAndFramerate As ToolStripStatusLabel
  Private nudFramerate As NumericUpDown
#End Region
#Region "Shared"
  ''' <summary>
  ''' Converts a 0-100 percent into the text of the exposure-time label. The percent is mapped
  ''' linearly between the cached minimum and the maximum allowable time, divided by 1000, and then
  ''' given fewer decimals as it grows. Example with a cached minimum of 100 and an allowable
  ''' maximum of 327680: 25 percent gives 25 * 327580 / 100 + 100 = 81995, which divided by 1000 is
  ''' 81.995; that is under 100, so it formats with one decimal as 82.0.
  ''' </summary>
  Private Function ExposureTime(Percent As Single) As String
    If Percent < 0 Or Percent > 100 Then
      Throw New Exception("Percent allowable range is 0-100")
    End If
    Dim timeValue = ((Percent) * (CSng(mCameraMaximumAllowableExposureTime - mCameraMinimumExposureTime)) / 100) + mCameraMinimumExposureTime
    timeValue /= 1000
    ' Keeps about three to four significant digits: 0.5 shows as 0.500, 5 as 5.00, 50 as 50.0 and
    ' 500 as 500.
    If timeValue < 1 Then
      Return timeValue.ToString("F3")
    ElseIf timeValue < 10 Then
      Return timeValue.ToString("F2")
    ElseIf timeValue < 100 Then
      Return timeValue.ToString("F1")
    Else
      Return timeValue.ToString("F0")
    End If
  End Function
  ''' <summary>
  ''' Reads the recipe's ExposureTime text as either one percent or a comma-separated pair for dual
  ''' exposure. Each value must be 0-100, and the second value of a pair must be strictly greater
  ''' than the first. For example, "25,75" yields {25, 75}, "75,25" and "25,25" throw, "1,2,3"
  ''' throws for having three parts, and "50" yields {50}. Any failure throws rather than returning
  ''' a partial list.
  ''' </summary>
  Public Shared Function GetRecipeExposureTime(Recipe As akx_recipe) As List(Of Single)
    If String.IsNullOrWhiteSpace(Recipe.ExposureTime) Then
      Throw New Exception("The loaded recipe contains an invalid 'Exposure Time' value.")
    End If
    Dim values As New List(Of Single)
    If Recipe.ExposureTime.Contains(",") Then
      Dim arr = Recipe.ExposureTime.Split(","c)
      If arr.Length <> 2 Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings.")
      End If
      Dim exposure1 As Single
      If Not Single.TryParse(arr(0), exposure1) Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings: invalid ExposureTime1.")
      End If
      If exposure1 < 0 Or exposure1 > 100 Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings: invalid ExposureTime1.")
      End If
      Dim exposure2 As Single
      If Not Single.TryParse(arr(1), exposure2) Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings: invalid ExposureTime2.")
      End If
      If exposure2 < 0 Or exposure2 > 100 Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings: invalid ExposureTime2.")
      End If
      If exposure2 <= exposure1 Then
        Throw New Exception("The loaded recipe contains invalid 'Dual Exposure' settings: ExposureTime2 <= ExposureTime1.")
      End If
      values.Add(exposure1)
      values.Add(exposure2)
    Else
      Dim exposure1 As Single
      If Not Single.TryParse(Recipe.ExposureTime, exposure1) Then
        Throw New Exception("The loaded recipe contains an invalid 'Exposure Time' value.")
      End If
      If exposure1 < 0 Or exposure1 > 100 Then
        Throw New Exception("The loaded recipe contains an invalid 'Exposure Time' value.")
      End If
      values.Add(exposure1)
    End If
    ' When the recorded application version is blank, the percents are returned unscaled.
    If String.IsNullOrWhiteSpace(Recipe.AKMFile.metadata("ApplicationVersion").val) Then
      Return values
    End If
    ' The version text is searched for a four-part version pattern; if nothing matches, the values
    ' are also returned unscaled.
    Dim regex As New System.Text.RegularExpressions.Regex("\d.\d.\d{4,5}.0")
    Dim match = regex.Match(Recipe.AKMFile.metadata("ApplicationVersion").val)
    If match.Success Then
      Dim version As New Version(match.Value)
      ' For recipes from builds below this threshold, each percent is multiplied by the current
      ' camera's scale factor; for example, 40 with a factor of 0.5 becomes 20. Reading the factor
      ' here can throw if the camera's limits cannot be read.
      If version.Build < 19254 Then ' changes to how we work with camera brightness parameters (GG Gain) were made in Build 19254
        For i = 0 To values.Count - 1
          values(i) *= BrightnessParameter_ScaleFactor
        Next
      End If
    End If
    Return values
  End Function
  ''' <summary>
  ''' Ratio of the allowed exposure span to the camera's full span. It converts a 0-100 percent into
  ''' the value written to ShutterSpeed or ShutterSpeed2, and back again. Each read refreshes the
  ''' shared minimum and maximum from the driver and sets the allowable maximum from the camera
  ''' model and equipment, so the value is recomputed on every access and has side effects that
  ''' ExposureTime depends on.
  ''' </summary>
  Public Shared ReadOnly Property BrightnessParameter_ScaleFactor As Single
    Get
      ' A simulated camera always gets 1, and its limits are not read.
      If DriverMgr.singleton.drv_camera.Model.ToLower = "simulatedcamera" Then
        Return 1
      End If
      ' Both limits must exist and convert to integers, or the getter throws with the model name.
      ' A conversion error is rethrown with the same message, without the inner exception.
      If Not DriverMgr.singleton.drv_camera.global_properties.exists(ICameraDriver.PropertyName.AbsoluteExposureTimeMin) Then
        Throw New Exception("Cannot determine the minimum allowable exposure time for the " & DriverMgr.singleton.drv_camera.Model & " camera.")
      End If
      If Not DriverMgr.singleton.drv_camera.global_properties.exists(ICameraDriver.PropertyName.AbsoluteExposureTimeMax) Then
        Throw New Exception("Cannot determine the maximum allowable exposure time for the " & DriverMgr.singleton.drv_camera.Model & " camera.")
      End If
      Try
        mCameraMinimumExposureTime = CInt(DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.AbsoluteExposureTimeMin).val)
      Catch ex As Exception
        Throw New Exception("Cannot determine the minimum allowable exposure time for the " & DriverMgr.singleton.drv_camera.Model & " camera.")
      End Try
      Try
        mCameraMaximumExposureTime = CInt(DriverMgr.singleton.drv_camera.global_properties(ICameraDriver.PropertyName.AbsoluteExposureTimeMax).val)
      Catch ex As Exception
        Throw New Exception("Cannot determine the maximum allowable exposure time for the " & DriverMgr.singleton.drv_camera.Model & " camera.")
      End Try
      ' Model names are compared in lower case. Most cases assign a fixed allowable maximum, some
      ' depend on the equipment type or the internal license, and unlisted models return 1, which
      ' means the full range.
      Select Case DriverMgr.singleton.drv_camera.Model.ToLower
        Case "sca1400-17gm"
          mCameraMaximumAllowableExposureTime = 327680
        Case "sca1390-17gm"
          mCameraMaximumAllowableExposureTime = 327680
        Case "aca1920-40gm"
          mCameraMaximumAllowableExposureTime = 327680
        Case "aca1920-40um"
          mCameraMaximumAllowableExposureTime = 327680
        Case "aca1600-20gm"
          mCameraMaximumAllowableExposureTime = 80000 'limited to 80 ms for SMT X10-HS - can be limited to 90 per Basler
          ' An internal license doubles the allowable maximum for this model.
          If LicenseCheck.VelmeRel_Internal_License Then mCameraMaximumAllowableExposureTime = 160000
        Case "ava2300-25gm"
          mCameraMaximumAllowableExposureTime = 34000
        Case "aca2040-90um"
          mCameraMaximumAllowableExposureTime = 800000
        Case "aca2440-35um"
          mCameraMaximumAllowableExposureTime = 800000
        Case "aca2040-25gm"
          If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.DIC3_Recipe Then
            mCameraMaximumAllowableExposureTime = 150000
          Else
            mCameraMaximumAllowableExposureTime = 100000
          End If
        Case "aca3800-10gm"
          mCameraMaximumAllowableExposureTime = 16000
        Case "aca1300-60gmnir"
          mCameraMaximumAllowableExposureTime = 73280
          ' As above, an internal license doubles this model's allowable maximum.
          If LicenseCheck.VelmeRel_Internal_License Then mCameraMaximumAllowableExposureTime = 73280 * 2
        Case "a2a4504-18umpro", "a2a4508-20umbas"
          Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
              mCameraMaximumAllowableExposureTime = 100000 '100ms
            Case Else
              ' These models throw on any equipment other than the two left/right front/back DIC
              ' types, so every caller that reads the factor fails on other equipment.
              Throw New Exception("Camera model '" & DriverMgr.singleton.drv_camera.Model & "' only supported on DIC2/DIC3 equipment.")
          End Select
        Case "aca4096-40um"
          Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.LM_Recipe, AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe, AnalysisEngine.Equipment_t.Solder_Inspection_Recipe
              ' On LM and solder inspection equipment the factor is 1, so percentages reach the
              ' driver unchanged. The minimum and maximum were still refreshed above, but the
              ' allowable maximum keeps whatever value it already had.
              Return 1
            Case AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.Dicing_Recipe
              'It is important to subtract the highest possible future oversampling*Number of Scans delay value, and US2G5050 leg wait time
              '   in order to get the most accurate min/max framerates
              mCameraMaximumAllowableExposureTime = CInt(DriverMgr.singleton.drv_camera_trigger.global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val) - 11600
            Case Else
              mCameraMaximumAllowableExposureTime = 800000
          End Select
        Case "aca2500-60um", "boa5120-230cm", "boa4500-45cm"
          Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
              mCameraMaximumAllowableExposureTime = 100000
            Case AnalysisEngine.Equipment_t.LM_Recipe, AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe, AnalysisEngine.Equipment_t.Solder_Inspection_Recipe
              Return 1
            Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe
              'It is important to subtract the highest possible future oversampling*Number of Scans delay value, and US2G5050 leg wait time
              '   in order to get the most accurate min/max framerates
              mCameraMaximumAllowableExposureTime = CInt(DriverMgr.singleton.drv_camera_trigger.global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val) - 11600
            Case Else
              ' Equipment not listed gets the camera's full range, a factor of 1.
              mCameraMaximumAllowableExposureTime = mCameraMaximumExposureTime
          End Select
        Case "aca4112-20um", "aca4112-30um"
          Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
              mCameraMaximumAllowableExposureTime = 100000
            Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.Dicing_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe
              'It is important to subtract the highest possible future oversampling*Number of Scans delay value, and US2G5050 leg wait time
              '   in order to get the most accurate min/max framerates
              mCameraMaximumAllowableExposureTime = CInt(DriverMgr.singleton.drv_camera_trigger.global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val) - 11600
            Case Else
              mCameraMaximumAllowableExposureTime = mCameraMaximumExposureTime
          End Select
        Case Else
          Return 1
      End Select
      ' Example: a minimum of 100, a maximum of 1000000 and an allowable maximum of 80000 give
      ' (80000 - 100) / (1000000 - 100) ≈ 0.0799, so 50 percent is written to the driver as about
      ' 4.0. An allowable maximum equal to the camera maximum gives exactly 1.
      Return CSng((mCameraMaximumAllowableExposureTime - mCameraMinimumExposureTime) / (mCameraMaximumExposureTime - mCameraMinimumExposureTime))
    End Get
  End Property
#End Region
#Region "Non-Shared Methods"
  ''' <summary>
  ''' Adds the gain group only when the camera exposes a Gain property; otherwise grpGain stays
  ''' Nothing, which GainSupported and the exposure-group layout test for. It has to run after
  ''' grpHighlightPixels and the optional restricted-pixels checkbox exist, because it is placed
  ''' below the lower of the two.
  ''' </summary>
  Private Sub AddGainRelatedControls()
    If Not DriverMgr.singleton.drv_camera.global_properties.exists("Gain") Then
      Exit Sub
    End If
    grpGain = New GroupBox
    grpGain.Text = "Gain (%)"
    grpGain.Size = New Size(grpHighlightPixels.Width, 99)
    If chkShowRestrictedPixels IsNot Nothing Then
      grpGain.Location = New Point(grpHighlightPixels.Left, chkShowRestrictedPixels.Bottom + 18)
    Else
      grpGain.Location = New Point(grpHighlightPixels.Left, grpHighlightPixels.Bottom + 18)
    End If
    Controls.Add(grpGain)
    nudGain = New NumericUpDown
    AddHandler nudGain.Enter, AddressOf nudGain_Enter
    AddHandler nudGain.TextChanged, AddressOf nudGain_TextChanged
    AddHandler nudGain.Validating, AddressOf nudGain_Validating
    AddHandler nudGain.KeyDown, AddressOf nudGain_KeyDown
    nudGain.DecimalPlaces = 1
    nudGain.Width = 57
    ' Centres the box horizontally in the group; the track bar below is centred the same way.
    nudGain.Location = New Point((grpGain.Width / 2) - (nudGain.Width / 2), 27)
    nudGain.TabIndex = 0
    nudGain.Value = 0
    grpGain.Controls.Add(nudGain)
    tbarGain = New TrackBar
    AddHandler tbarGain.LostFocus, AddressOf tbarGain_LostFocus
    AddHandler tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
    tbarGain.Size = New System.Drawing.Size(162, 45)
    tbarGain.Location = New Point((grpGain.Width / 2) - (tbarGain.Width / 2), nudGain.Bottom + 4)
    ' Track bar units are tenths of a percent, so 0-1000 covers 0.0-100.0.
    tbarGain.Maximum = 1000
    tbarGain.TabIndex = 1
    tbarGain.TickStyle = TickStyle.None
    tbarGain.Value = 0
    grpGain.Controls.Add(tbarGain)
  End Sub
#End Region
#Region "Constructor"
  ''' <summary>
  ''' Builds every control after the designer initialisation and stacks the groups vertically:
  ''' highlight pixels, the optional calibration checkboxes, the optional gain group, the exposure
  ''' group, and then either a second exposure group or a dual exposure panel. Finally it grows
  ''' ClientSize so everything fits above the status strip. Which parts exist depends on the
  ''' equipment type, the internal license and the camera's properties, and later members check the
  ''' optional fields for Nothing.
  ''' </summary>
  Public Sub New()
    InitializeComponent()

    ' Engine events keep the groups' enabled state in step with live grabbing and the engine
    ' state. Each handler uses Invoke to run its work on the form's thread.
    AddHandler EventMgr.singleton.CAMERA_LIVE_OFF, AddressOf Engine_CAMERA_LIVE_OFF
    AddHandler EventMgr.singleton.CAMERA_LIVE_ON, AddressOf Engine_CAMERA_LIVE_ON
    AddHandler EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Engine_ENGINE_STATE_CHANGED

    grpHighlightPixels = New GroupBox
    ' The initial enabled state reflects whether the camera is grabbing right now; the
    ' CAMERA_LIVE_ON and CAMERA_LIVE_OFF handlers update it later.
    grpHighlightPixels.Enabled = DriverMgr.singleton.drv_camera.GrabbingContinuously
    grpHighlightPixels.Text = "Highlight Pixels"
    grpHighlightPixels.Size = New Size(200, 60)
    grpHighlightPixels.Location = New Point((ClientSize.Width / 2) - (grpHighlightPixels.Width / 2), 14)
    Controls.Add(grpHighlightPixels)
    chkDark = New CheckBox
    AddHandler chkDark.Click, AddressOf chkDark_Click
    chkDark.AutoSize = True
    chkDark.Location = New Point(28, 28)
    chkDark.TabIndex = 0
    chkDark.Text = "Dark"
    grpHighlightPixels.Controls.Add(chkDark)
    chkSaturated = New CheckBox
    AddHandler chkSaturated.Click, AddressOf chkSaturated_Click
    chkSaturated.AutoSize = True
    chkSaturated.Location = New Point(chkDark.Right + 26, chkDark.Top)
    chkSaturated.TabIndex = 1
    chkSaturated.Text = "Saturated"
    grpHighlightPixels.Controls.Add(chkSaturated)
    ' The calibration checkboxes appear only with the internal license on these equipment types.
    ' They start disabled until CheckForXyCalibration finds a calibration.
    If License.LicenseCheck.VelmeRel_Internal_License Then
      Select Case AnalysisEngine.singleton.Equipment
        Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.Dicing_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe
          chkApplyXYCalibration = New CheckBox
          AddHandler chkApplyXYCalibration.Click, AddressOf chkApplyXYCalibration_Click
          chkApplyXYCalibration.Enabled = False
          chkApplyXYCalibration.AutoSize = True
          chkApplyXYCalibration.Text = "Apply XY Calibration"
          Controls.Add(chkApplyXYCalibration)
          chkApplyXYCalibration.Location = New Point((ClientSize.Width / 2) - (chkApplyXYCalibration.Width / 2) - 11, grpHighlightPixels.Bottom + 18)

          chkApplyXYCalibration.TabIndex = 1
          chkShowRestrictedPixels = New CheckBox
          AddHandler chkShowRestrictedPixels.Click, AddressOf chkShowRestrictedPixels_Click
          chkShowRestrictedPixels.Enabled = False
          chkShowRestrictedPixels.AutoSize = True
          chkShowRestrictedPixels.Text = "Show Restricted Pixels"
          Controls.Add(chkShowRestrictedPixels)
          chkShowRestrictedPixels.Location = New Point(chkApplyXYCalibration.Left + 17, chkApplyXYCalibration.Bottom + 8)
          chkShowRestrictedPixels.TabIndex = 2
      End Select
    End If
    ' Gain controls are added on the listed inspection equipment, never on the left/right
    ' front/back DIC or LM types, and on any other equipment only with the internal license.
    Select Case AnalysisEngine.singleton.Equipment
      Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.Dicing_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe
        AddGainRelatedControls()
      Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe
      Case AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
      Case AnalysisEngine.Equipment_t.LM_Recipe
      Case AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe
      Case Else
        If License.LicenseCheck.VelmeRel_Internal_License Then
          AddGainRelatedControls()
        End If
    End Select
    grpExposure = New GroupBox
    grpExposure.Text = "Exposure (%)"
    ' Exposure can be edited only while the camera grabs continuously and only if it has a
    ' ShutterSpeed property.
    grpExposure.Enabled = DriverMgr.singleton.drv_camera.GrabbingContinuously And DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed")
    grpExposure.Size = New Size(grpHighlightPixels.Width, 99)
    ' Picks the control the exposure group sits below: the gain group if it was built, the
    ' restricted-pixels checkbox on CH equipment, and otherwise the highlight group.
    Dim grpGainBottom As Integer
    If grpGain IsNot Nothing Then
      grpGainBottom = grpGain.Bottom
    Else
      If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.CH_Recipe AndAlso chkShowRestrictedPixels IsNot Nothing Then
        grpGainBottom = chkShowRestrictedPixels.Bottom
      Else
        grpGainBottom = grpHighlightPixels.Bottom
      End If
    End If
    grpExposure.Location = New Point(grpHighlightPixels.Left, grpGainBottom + 14)
    Controls.Add(grpExposure)
    nudExposure = New NumericUpDown
    AddHandler nudExposure.Enter, AddressOf nudExposure_Enter
    AddHandler nudExposure.TextChanged, AddressOf nudExposure_TextChanged
    AddHandler nudExposure.Validating, AddressOf nudExposure_Validating
    AddHandler nudExposure.KeyDown, AddressOf nudExposure_KeyDown
    AddHandler nudExposure.GotFocus, AddressOf nudIris_GotFocus
    nudExposure.DecimalPlaces = 1
    nudExposure.Width = 57
    nudExposure.Location = New Point((grpExposure.Width / 2) - (nudExposure.Width / 2), 27)
    nudExposure.TabIndex = 0
    ' Starts at 50 percent, matching the 500 tenths set on the track bar below. The TextChanged
    ' handler is already attached, but here it only recolours the box.
    nudExposure.Value = 50
    grpExposure.Controls.Add(nudExposure)
    tbarExposure = New TrackBar
    AddHandler tbarExposure.LostFocus, AddressOf tbarExposure_LostFocus
    AddHandler tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
    tbarExposure.Size = New Size(162, 45)
    tbarExposure.Location = New Point((grpExposure.Width / 2) - (tbarExposure.Width / 2), nudExposure.Bottom + 4)
    tbarExposure.Maximum = 1000
    tbarExposure.TabIndex = 1
    tbarExposure.TickStyle = TickStyle.None
    tbarExposure.Value = 500
    grpExposure.Controls.Add(tbarExposure)
    StatusStrip1 = New StatusStrip
    tsslExposureTimeAndFramerate = New ToolStripStatusLabel
    StatusStrip1.Items.Add(tsslExposureTimeAndFramerate)
    Controls.Add(StatusStrip1)
    ' LM equipment gets no extra exposure controls. The left/right front/back DIC types may get a
    ' second exposure group and a frame-rate box, and all other equipment gets the dual exposure
    ' panel.
    Select Case AnalysisEngine.singleton.Equipment
      Case AnalysisEngine.Equipment_t.LM_Recipe, AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe

      Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
        ' Only when the driver groups the cameras as left/right and front/back does the first
        ' group become the left/right exposure. A second group, copying the first group's size,
        ' decimals, range and positions, then drives ShutterSpeed2, and each group shows its
        ' exposure time in its own label instead of the status strip.
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
          lblExposureMs = New Label
          lblExposureMs.Width = tbarExposure.Width
          lblExposureMs.TextAlign = ContentAlignment.MiddleCenter
          lblExposureMs.Location = New Point((grpExposure.Width / 2) - (lblExposureMs.Width / 2), tbarExposure.Bottom - lblExposureMs.Height + 1)
          grpExposure.Controls.Add(lblExposureMs)
          lblExposureMs.BringToFront()

          grpExposure.Text = "Left/Right Exposure (%)"

          grpExposure2 = New GroupBox
          grpExposure2.Text = "Front/Back Exposure (%)"
          grpExposure2.Enabled = grpExposure.Enabled
          grpExposure2.Size = grpExposure.Size
          grpExposure2.Location = New Point(grpExposure.Left, grpExposure.Bottom + 14)
          Controls.Add(grpExposure2)

          nudExposure2 = New NumericUpDown
          ' nudExposure2 and tbarExposure2 share the first exposure's handlers, which check the
          ' sender to choose the matching track bar and update method.
          AddHandler nudExposure2.Enter, AddressOf nudExposure_Enter
          AddHandler nudExposure2.TextChanged, AddressOf nudExposure_TextChanged
          AddHandler nudExposure2.Validating, AddressOf nudExposure_Validating
          AddHandler nudExposure2.KeyDown, AddressOf nudExposure_KeyDown
          nudExposure2.DecimalPlaces = nudExposure.DecimalPlaces
          nudExposure2.Width = nudExposure.Width
          nudExposure2.Location = nudExposure.Location
          nudExposure2.TabIndex = 0
          nudExposure2.Value = nudExposure.Value
          grpExposure2.Controls.Add(nudExposure2)

          tbarExposure2 = New TrackBar
          AddHandler tbarExposure2.LostFocus, AddressOf tbarExposure_LostFocus
          AddHandler tbarExposure2.ValueChanged, AddressOf tbarExposure_ValueChanged
          tbarExposure2.Size = tbarExposure.Size
          tbarExposure2.Location = tbarExposure.Location
          tbarExposure2.Maximum = tbarExposure.Maximum
          tbarExposure2.TabIndex = 1
          tbarExposure2.TickStyle = tbarExposure.TickStyle
          tbarExposure2.Value = 500
          grpExposure2.Controls.Add(tbarExposure2)

          lblExposure2Ms = New Label
          lblExposure2Ms.Width = tbarExposure2.Width
          lblExposure2Ms.TextAlign = ContentAlignment.MiddleCenter
          lblExposure2Ms.Location = New Point((grpExposure.Width / 2) - (lblExposure2Ms.Width / 2), tbarExposure2.Bottom - lblExposure2Ms.Height + 1)
          grpExposure2.Controls.Add(lblExposure2Ms)
          lblExposure2Ms.BringToFront()

          ' Grows the form so that the second group and the status strip fit.
          ClientSize = New Size(ClientSize.Width, grpExposure2.Bottom + 20 + StatusStrip1.Height)
        End If
        ' Without the internal license these equipment types get no frame-rate box.
        If Not License.LicenseCheck.VelmeRel_Internal_License() Then Exit Select
        ' The frame-rate box allows 1-15, defaults to 6 and is pinned to the right edge; its
        ' Validating handler writes DesiredFrameRate.
        nudFramerate = New NumericUpDown
        AddHandler nudFramerate.Enter, AddressOf nudFramerate_Enter
        AddHandler nudFramerate.TextChanged, AddressOf nudFramerate_TextChanged
        AddHandler nudFramerate.Validating, AddressOf nudFramerate_Validating
        AddHandler nudFramerate.KeyDown, AddressOf nudFramerate_KeyDown
        nudFramerate.Maximum = 15
        nudFramerate.Minimum = 1
        nudFramerate.Width = 50
        nudFramerate.Value = 6
        Controls.Add(nudFramerate)
        nudFramerate.Location = New Point(ClientSize.Width - nudFramerate.Width, grpHighlightPixels.Bottom)
      ' Everything else gets dual exposure, starting at 25 and 75 percent. The exposure group is
      ' enlarged and a checkable panel is placed under the track bar, with a label plus Show and
      ' Set buttons for each exposure. The buttons start disabled; once the panel is checked,
      ' UpdateExposure enables the ones for the exposure not currently shown.
      Case Else
        'FOR DC-56853 - add a second 'Exposure' control that DUAL EXPOSURE!
        mExposure1 = 25
        mExposure2 = 75
        grpExposure.Height += 125
        grpDualExposure = New VelmeRel.Controls.CheckedGroupBox
        AddHandler grpDualExposure.CheckboxClick, AddressOf grpDualExposure_CheckboxClick
        grpDualExposure.CheckboxText = "Dual Exposure"
        grpDualExposure.Width = 174
        grpDualExposure.Location = New Point((grpExposure.Width / 2) - (grpDualExposure.Width / 2), tbarExposure.Bottom)
        lblExposure1 = New Label
        lblExposure1.Enabled = False
        lblExposure1.Width = (grpDualExposure.Width / 2) - 8
        lblExposure1.TextAlign = ContentAlignment.MiddleCenter
        lblExposure1.Location = New Point(8, 20)
        lblExposure1.Text = "Exp1 = " & mExposure1.ToString("F1") & "%"
        grpDualExposure.Controls.Add(lblExposure1)
        btnShowExposure1 = New Button
        AddHandler btnShowExposure1.Click, AddressOf btnShowExposure1_Click
        btnShowExposure1.Enabled = False
        btnShowExposure1.Width = 50
        btnShowExposure1.Text = "Show"
        btnShowExposure1.Location = New Point(lblExposure1.Left + (lblExposure1.Width / 2) - (btnShowExposure1.Width / 2), lblExposure1.Bottom + 8)
        grpDualExposure.Controls.Add(btnShowExposure1)
        btnSetExposure1 = New Button
        AddHandler btnSetExposure1.Click, AddressOf btnSetExposure1_Click
        btnSetExposure1.Enabled = False
        btnSetExposure1.Width = btnShowExposure1.Width
        btnSetExposure1.Location = New Point(btnShowExposure1.Left, btnShowExposure1.Bottom + 8)
        btnSetExposure1.Text = "Set"
        grpDualExposure.Controls.Add(btnSetExposure1)
        lblExposure2 = New Label
        lblExposure2.Enabled = False
        lblExposure2.Width = lblExposure1.Width
        lblExposure2.TextAlign = ContentAlignment.MiddleCenter
        lblExposure2.Location = New Point((grpDualExposure.Width / 2) + 4, lblExposure1.Top)
        lblExposure2.Text = "Exp2 = " & mExposure2.ToString("F1") & "%"
        grpDualExposure.Controls.Add(lblExposure2)
        btnShowExposure2 = New Button
        AddHandler btnShowExposure2.Click, AddressOf btnShowExposure2_Click
        btnShowExposure2.Enabled = False
        btnShowExposure2.Width = 50
        btnShowExposure2.Text = "Show"
        btnShowExposure2.Location = New Point(lblExposure2.Left + (lblExposure2.Width / 2) - (btnShowExposure2.Width / 2), lblExposure2.Bottom + 8)
        grpDualExposure.Controls.Add(btnShowExposure2)
        btnSetExposure2 = New Button
        AddHandler btnSetExposure2.Click, AddressOf btnSetExposure2_Click
        btnSetExposure2.Enabled = False
        btnSetExposure2.Width = btnShowExposure2.Width
        btnSetExposure2.Location = New Point(btnShowExposure2.Left, btnShowExposure2.Bottom + 8)
        btnSetExposure2.Text = "Set"
        grpDualExposure.Controls.Add(btnSetExposure2)
        ' The panel height comes from its lowest button, and the exposure group is then sized
        ' around the panel, replacing the earlier 125-pixel increase.
        grpDualExposure.Height = btnSetExposure1.Bottom + 12
        grpExposure.Controls.Add(grpDualExposure)
        grpExposure.Height = grpDualExposure.Bottom + 12
        ClientSize = New Size(ClientSize.Width, grpExposure.Bottom + 20 + StatusStrip1.Height)
    End Select
  End Sub
#End Region

  ''' <summary>
  ''' Mirrors the restricted-pixels checkbox and sends the same value to the driver's overlay. It
  ''' needs the calibration checkboxes, which exist only with the internal license on certain
  ''' equipment.
  ''' </summary>
  Public Property ShowRestrictedPixels() As Boolean
    Get
      Return chkShowRestrictedPixels.Checked
    End Get
    Set(Value As Boolean)
      chkShowRestrictedPixels.Checked = Value
      DriverMgr.singleton.drv_camera.OverlayEnabled = Value
    End Set
  End Property
  ''' <summary>
  ''' Turns the driver's camera calibration on or off with the checkbox and enables the
  ''' restricted-pixels option only while calibration is checked. The overlay is then reapplied from
  ''' that option's checkbox.
  ''' </summary>
  Private Sub chkApplyXYCalibration_Click(sender As System.Object, e As System.EventArgs)
    DriverMgr.singleton.drv_camera.ApplyCameraCalibration = chkApplyXYCalibration.Checked
    chkShowRestrictedPixels.Enabled = chkApplyXYCalibration.Checked
    DriverMgr.singleton.drv_camera.OverlayEnabled = chkShowRestrictedPixels.Checked
  End Sub
  Private Sub chkShowRestrictedPixels_Click(sender As System.Object, e As System.EventArgs)
    DriverMgr.singleton.drv_camera.OverlayEnabled = chkShowRestrictedPixels.Checked
  End Sub
  ''' <summary>
  ''' Syncs the calibration checkboxes with whether the driver holds an XY calibration. With a
  ''' calibration, it is applied and both boxes become usable. Without one, both boxes are disabled,
  ''' restricted pixels is unchecked, and the driver's calibration and overlay are switched off.
  ''' Does nothing when the checkboxes were not built.
  ''' </summary>
  Public Sub CheckForXyCalibration()
    If chkApplyXYCalibration Is Nothing Then Exit Sub

    chkApplyXYCalibration.Checked = DriverMgr.singleton.drv_camera.XYCalibration IsNot Nothing
    chkApplyXYCalibration.Enabled = chkApplyXYCalibration.Checked
    chkShowRestrictedPixels.Enabled = chkApplyXYCalibration.Checked
    If Not chkShowRestrictedPixels.Enabled Then
      chkShowRestrictedPixels.Checked = False
    End If
    DriverMgr.singleton.drv_camera.ApplyCameraCalibration = chkApplyXYCalibration.Checked
    DriverMgr.singleton.drv_camera.OverlayEnabled = chkShowRestrictedPixels.Checked
  End Sub

  ''' <summary>
  ''' Checking the panel jumps the display to Exposure 1 and sends it to the camera; unchecking
  ''' changes nothing on the camera. The Exposure 1 buttons are disabled because that exposure is
  ''' now shown, and UpdateExposure then re-enables buttons by comparing the track bar with each
  ''' stored exposure.
  ''' </summary>
  Private Sub grpDualExposure_CheckboxClick(sender As Object, e As EventArgs)
    If Not grpDualExposure.Checked Then Exit Sub

    ' mExposure1 passes through one-decimal text so the box gets a value it can hold, and the
    ' track bar gets tenths: 25 becomes 250.
    nudExposure.Value = mExposure1.ToString("F1")
    tbarExposure.Value = mExposure1 * 10
    btnShowExposure1.Enabled = False
    btnSetExposure1.Enabled = False
    UpdateExposure(nudExposure.Value)
  End Sub
  ''' <summary>
  ''' Shows Exposure 1 on the box and the camera, disabling its own buttons and enabling Exposure
  ''' 2's so the user can switch back.
  ''' </summary>
  Private Sub btnShowExposure1_Click(sender As Object, e As EventArgs)
    btnShowExposure1.Enabled = False
    btnSetExposure1.Enabled = False
    nudExposure.Value = mExposure1.ToString("F1")
    tbarExposure.Value = mExposure1 * 10
    btnShowExposure2.Enabled = True
    btnSetExposure2.Enabled = True
    UpdateExposure(nudExposure.Value)
  End Sub
  ''' <summary>
  ''' Stores the current box value as Exposure 1. A value of 100 is refused because Exposure 2 must
  ''' stay strictly higher and cannot go above 100.
  ''' </summary>
  Private Sub btnSetExposure1_Click(sender As Object, e As EventArgs)
    If nudExposure.Value = 100 Then
      MessageBox.Show("Exposure 1 cannot be set to 100.", "Dual Exposure Setting Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End If
    btnShowExposure1.Enabled = False
    btnSetExposure1.Enabled = False
    ' The round trip through one-decimal text trims the box value to a tenth before it is stored
    ' as a Single.
    mExposure1 = nudExposure.Value.ToString("F1")
    lblExposure1.Text = "Exp1 = " & mExposure1.ToString("F1") & "%"
    ' Keeps Exposure 1 below Exposure 2 by moving Exposure 2 to 0.1 above it. For example, setting
    ' 80 while Exposure 2 is 75 makes Exposure 2 80.1, and its buttons are enabled because it no
    ' longer matches the display.
    If mExposure2 <= mExposure1 Then
      mExposure2 = mExposure1 + 0.1
      lblExposure2.Text = "Exp2 = " & mExposure2.ToString("F1") & "%"
      btnShowExposure2.Enabled = True
      btnSetExposure2.Enabled = True
    End If
  End Sub
  ''' <summary>
  ''' Shows Exposure 2 on the box and the camera, the mirror of btnShowExposure1_Click.
  ''' </summary>
  Private Sub btnShowExposure2_Click(sender As Object, e As EventArgs)
    btnShowExposure2.Enabled = False
    btnSetExposure2.Enabled = False
    nudExposure.Value = mExposure2.ToString("F1")
    tbarExposure.Value = mExposure2 * 10
    btnShowExposure1.Enabled = True
    btnSetExposure1.Enabled = True
    UpdateExposure(nudExposure.Value)
  End Sub
  ''' <summary>
  ''' Mirror of the Exposure 1 setter. A value of 0 is refused because Exposure 1 must stay strictly
  ''' lower, and a clash moves Exposure 1 to 0.1 below; for example, setting 20 while Exposure 1 is
  ''' 25 makes Exposure 1 19.9.
  ''' </summary>
  Private Sub btnSetExposure2_Click(sender As Object, e As EventArgs)
    If nudExposure.Value = 0 Then
      MessageBox.Show("Exposure 2 cannot be set to 0.", "Dual Exposure Setting Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End If
    btnShowExposure2.Enabled = False
    btnSetExposure2.Enabled = False
    mExposure2 = nudExposure.Value.ToString("F1")
    lblExposure2.Text = "Exp2 = " & mExposure2.ToString("F1") & "%"
    If mExposure1 >= mExposure2 Then
      mExposure1 = mExposure2 - 0.1
      lblExposure1.Text = "Exp1 = " & mExposure1.ToString("F1") & "%"
      btnShowExposure1.Enabled = True
      btnSetExposure1.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' Programmatic access to the stored Exposure 1; it throws when the dual exposure panel was not
  ''' built. The setter accepts 0-99, updates the label and moves Exposure 2 up when needed, but
  ''' sends nothing to the camera.
  ''' </summary>
  Public Property DualExposure_Exp1 As Single
    Get
      If grpDualExposure Is Nothing Then
        Throw New Exception("Exposure1 is not available as the current configuration does support Dual Exposure.")
      End If
      If grpDualExposure Is Nothing Then
        Throw New Exception("Exposure1 is not current supported.")
      End If
      Return mExposure1
    End Get
    Set(value As Single)
      If grpDualExposure Is Nothing Then
        Throw New Exception("Exposure1 is not available as the current configuration does support Dual Exposure.")
      End If
      If value < 0 Or value > 99 Then
        Throw New Exception("Exposure1 allowable value is 0-99.")
      End If
      mExposure1 = value
      lblExposure1.Text = "Exp1 = " & mExposure1.ToString("F1") & "%"
      If mExposure2 <= mExposure1 Then
        mExposure2 = mExposure1 + 0.1
        lblExposure2.Text = "Exp2 = " & mExposure2.ToString("F1") & "%"
      End If
    End Set
  End Property
  ''' <summary>
  ''' Same rules as DualExposure_Exp1 for Exposure 2, with a 1-100 range; a clash moves Exposure 1
  ''' to 0.1 below. Setting 1 while Exposure 1 is 25 gives Exposure 1 = 0.9.
  ''' </summary>
  Public Property DualExposure_Exp2 As Single
    Get
      If grpDualExposure Is Nothing Then
        Throw New Exception("Exposure2 is not available as the current configuration does support Dual Exposure.")
      End If
      Return mExposure2
    End Get
    Set(value As Single)
      If grpDualExposure Is Nothing Then
        Throw New Exception("Exposure2 is not available as the current configuration does support Dual Exposure.")
      End If
      If value < 1 Or value > 100 Then
        Throw New Exception("Exposure2 allowable value is 1-100.")
      End If
      mExposure2 = value
      lblExposure2.Text = "Exp2 = " & mExposure2.ToString("F1") & "%"
      If mExposure1 >= mExposure2 Then
        mExposure1 = mExposure2 - 0.1
        lblExposure1.Text = "Exp1 = " & mExposure1.ToString("F1") & "%"
      End If
    End Set
  End Property
  ''' <summary>
  ''' True only on equipment where the constructor built the dual exposure panel.
  ''' </summary>
  Public ReadOnly Property DualExposureSupported As Boolean
    Get
      Return grpDualExposure IsNot Nothing
    End Get
  End Property
  ''' <summary>
  ''' Sets the panel's check state and, when it changes, calls the click handler directly, so
  ''' enabling in code has the same effect as a user click: the display jumps to Exposure 1 and that
  ''' value is sent to the camera.
  ''' </summary>
  Public Property DualExposureEnabled As Boolean
    Get
      If grpDualExposure Is Nothing Then
        Throw New Exception("DualExposureEnabled is not available as the current configuration does support Dual Exposure.")
      End If
      Return grpDualExposure.Checked
    End Get
    Set(value As Boolean)
      If grpDualExposure Is Nothing Then
        Throw New Exception("DualExposureEnabled is not available as the current configuration does support Dual Exposure.")
      End If
      If value <> grpDualExposure.Checked Then
        grpDualExposure.Checked = value
        grpDualExposure_CheckboxClick(New Object, New EventArgs)
      End If
    End Set
  End Property
#End Region
#Region "Focus Related"
#Region "Fields"

#End Region
#Region "Shared Methods"
  ''' <summary>
  ''' Maps a lens-control focus step colour to a signed step size. Coarse steps are ±250 and fine
  ''' ones ±5 or ±1, negative on the yellow, orange and red side. Any other value returns 0 because
  ''' FineCoarseAmount keeps its default.
  ''' </summary>
  Public ReadOnly Property LensFocusAdjustmentAmount(ByVal FocusAmount As LensController.ControlPanel.FocusAmountValue) As Integer
    Get
      Dim FineCoarseAmount As Integer
      Select Case FocusAmount
        Case LensController.ControlPanel.FocusAmountValue.YellowCoarse1
          FineCoarseAmount = -250
        Case LensController.ControlPanel.FocusAmountValue.OrangeFine2
          FineCoarseAmount = -5
        Case LensController.ControlPanel.FocusAmountValue.RedFine1
          FineCoarseAmount = -1
        Case LensController.ControlPanel.FocusAmountValue.GreenFine1
          FineCoarseAmount = 1
        Case LensController.ControlPanel.FocusAmountValue.BlueFine2
          FineCoarseAmount = 5
        Case LensController.ControlPanel.FocusAmountValue.CyanCoarse1
          FineCoarseAmount = 250
      End Select
      Return FineCoarseAmount
    End Get
  End Property
#End Region
#Region "Non-Shared Methods"

#End Region
#End Region

  ''' <summary>
  ''' When true, closing the form only hides it, so the same instance can be shown again.
  ''' </summary>
  Public Property HideOnClose() As Boolean
    Get
      Return mHideOnClose
    End Get
    Set(ByVal value As Boolean)
      mHideOnClose = value
    End Set
  End Property

  ''' <summary>
  ''' True only when the camera has a Gain property and the gain controls were built for this
  ''' equipment and license.
  ''' </summary>
  Public ReadOnly Property GainSupported As Boolean
    Get
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("Gain") Then
        Return False
      End If
      Return grpGain IsNot Nothing
    End Get
  End Property
  ''' <summary>
  ''' Gain in percent, read from and written to the camera's Gain property. The setter checks for
  ''' 0-100, writes the driver, then updates the box and the track bar (value * 10 tenths). The
  ''' handlers stay attached, but the track bar handler acts only when focused.
  ''' </summary>
  Public Property Gain() As Single
    Get
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("Gain") Then
        Throw New Exception("Gain property not supported.")
      End If
      Return CSng(DriverMgr.singleton.drv_camera.global_properties("Gain").val)
    End Get
    Set(ByVal value As Single)
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("Gain") Then
        Throw New Exception("Gain property not supported.")
      End If
      If value < 0 Or value > 100 Then
        Throw New Exception("Invalid Gain value: allowable range is 0-100%")
      End If
      DriverMgr.singleton.drv_camera.global_properties("Gain").set(value)
      nudGain.Value = value
      tbarGain.Value = value * 10
      tbarGain.Refresh()
      nudGain.Refresh()
    End Set
  End Property
  ''' <summary>
  ''' Updates the gain controls without touching the camera or the configuration. The handlers are
  ''' detached so that TextChanged, Validating and ValueChanged cannot write back, then reattached.
  ''' The box value is taken from the track bar, so the shown value is rounded to tenths: 37.26
  ''' becomes 373 tenths and displays 37.3.
  ''' </summary>
  Public Sub UpdateGainDisplay(ByVal value As Single)
    If value < 0 Or value > 100 Then
      Throw New Exception("Invalid Gain value: allowable range is 0-100%")
    End If
    RemoveHandler nudGain.TextChanged, AddressOf nudGain_TextChanged
    RemoveHandler nudGain.Validating, AddressOf nudGain_Validating
    RemoveHandler tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
    tbarGain.Value = value * 10
    nudGain.Value = (tbarGain.Value / 10).ToString("F1")
    AddHandler nudGain.TextChanged, AddressOf nudGain_TextChanged
    AddHandler nudGain.Validating, AddressOf nudGain_Validating
    AddHandler tbarGain.ValueChanged, AddressOf tbarGain_ValueChanged
    tbarGain.Refresh()
    nudGain.Refresh()
  End Sub
  ''' <summary>
  ''' Display-only update for exposure, the same as for gain, plus the exposure time in the status
  ''' strip. ExposureTime here uses the limits cached by the last read of
  ''' BrightnessParameter_ScaleFactor.
  ''' </summary>
  Public Sub UpdateExposureDisplay(ByVal value As Single)
    Dim s As String
    If value < 0 Or value > 100 Then
      Throw New Exception("Invalid 'Exposure' value: allowable range is 0-100%")
    End If
    RemoveHandler nudExposure.TextChanged, AddressOf nudExposure_TextChanged
    RemoveHandler nudExposure.Validating, AddressOf nudExposure_Validating
    RemoveHandler tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
    tbarExposure.Value = value * 10
    nudExposure.Value = (tbarExposure.Value / 10).ToString("F1")
    AddHandler nudExposure.TextChanged, AddressOf nudExposure_TextChanged
    AddHandler nudExposure.Validating, AddressOf nudExposure_Validating
    AddHandler tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
    tbarExposure.Refresh()
    nudExposure.Refresh()

    ' The time text is shown only when the camera reports an absolute exposure time. The listed
    ' equipment shows no frame-rate suffix, and all other equipment appends the camera's maximum
    ' frame rate.
    If DriverMgr.singleton.drv_camera.global_properties.exists(ICameraDriver.PropertyName.AbsoluteExposureTime) Then
      Select Case AnalysisEngine.singleton.Equipment
        Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.LM_Recipe, AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe, AnalysisEngine.Equipment_t.Solder_Inspection_Recipe
        Case Else
          s = " (" & DriverMgr.singleton.drv_camera.MaxFrameRate.ToString("F1") & " fps)"
      End Select
      tsslExposureTimeAndFramerate.Text = "Exposure Time: " & ExposureTime(value) & " ms" & s
    End If
  End Sub

  ''' <summary>
  ''' Exposure percent. The getter divides the driver's ShutterSpeed by the scale factor, undoing
  ''' UpdateExposure's multiplication, so a driver value of 4.0 with a factor of 0.08 reads back as
  ''' 50. The setter clamps to the box range, rounds to the box's decimals, updates the controls
  ''' with handlers detached, and then sends the value through UpdateExposure.
  ''' </summary>
  Public Property Exposure() As Single
    Get
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed") Then
        Throw New Exception("Iris property not supported.")
      End If
      Return CDbl(DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").val) / BrightnessParameter_ScaleFactor
    End Get
    Set(value As Single)
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed") Then
        Throw New Exception("Iris property not supported.")
      End If
      If value > nudExposure.Maximum Then value = nudExposure.Maximum
      If value < nudExposure.Minimum Then value = nudExposure.Minimum
      ' Rounds to the box's decimals so the box and track bar agree: 33.37 becomes 33.4 and 334
      ' tenths.
      Dim temp = CSng(value.ToString("F" & nudExposure.DecimalPlaces))
      RemoveHandler nudExposure.TextChanged, AddressOf nudExposure_TextChanged
      RemoveHandler nudExposure.Validating, AddressOf nudExposure_Validating
      RemoveHandler tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
      nudExposure.Value = temp
      tbarExposure.Value = temp * 10
      AddHandler nudExposure.TextChanged, AddressOf nudExposure_TextChanged
      AddHandler nudExposure.Validating, AddressOf nudExposure_Validating
      AddHandler tbarExposure.ValueChanged, AddressOf tbarExposure_ValueChanged
      tbarExposure.Refresh()
      nudExposure.Refresh()
      ' Sends the rounded value to the camera and raises BrightnessParameterUpdated; the user
      ' configuration is left unchanged.
      UpdateExposure(temp)
    End Set
  End Property

#Region "Controls... and More"
  ''' <summary>
  ''' Second-exposure counterpart of Exposure, using ShutterSpeed2 and the second controls. Those
  ''' controls exist only in left/right front/back grouping, and UpdateExposure2 throws elsewhere.
  ''' </summary>
  Public Property Exposure2() As Single
    Get
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed2") Then
        Throw New Exception("Iris2 property not supported.")
      End If
      Return CDbl(DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed2").val) / BrightnessParameter_ScaleFactor
    End Get
    Set(value As Single)
      If Not DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed2") Then
        Throw New Exception("Iris property not supported.")
      End If
      If value > nudExposure2.Maximum Then value = nudExposure2.Maximum
      If value < nudExposure2.Minimum Then value = nudExposure2.Minimum
      Dim temp = CSng(value.ToString("F" & nudExposure2.DecimalPlaces))
      RemoveHandler nudExposure2.TextChanged, AddressOf nudExposure_TextChanged
      RemoveHandler nudExposure2.Validating, AddressOf nudExposure_Validating
      RemoveHandler tbarExposure2.ValueChanged, AddressOf tbarExposure_ValueChanged
      nudExposure2.Value = temp
      tbarExposure2.Value = temp * 10
      AddHandler nudExposure2.TextChanged, AddressOf nudExposure_TextChanged
      AddHandler nudExposure2.Validating, AddressOf nudExposure_Validating
      AddHandler tbarExposure2.ValueChanged, AddressOf tbarExposure_ValueChanged
      tbarExposure2.Refresh()
      nudExposure2.Refresh()
      UpdateExposure2(temp)
    End Set
  End Property
  ''' <summary>
  ''' Checkbox state mirrored to the driver's saturated-pixel highlight. Unlike the click handler,
  ''' the setter does not write to the user configuration.
  ''' </summary>
  Public Property ColorSaturatedPixels() As Boolean
    Get
      Return chkSaturated.Checked
    End Get
    Set(value As Boolean)
      chkSaturated.Checked = value
      DriverMgr.singleton.drv_camera.ShowSaturatedPixels = value
    End Set
  End Property
  ''' <summary>
  ''' Same pattern as ColorSaturatedPixels, for the dark-pixel highlight.
  ''' </summary>
  Public Property ColorDarkPixels() As Boolean
    Get
      Return chkDark.Checked
    End Get
    Set(value As Boolean)
      chkDark.Checked = value
      DriverMgr.singleton.drv_camera.ShowDarkPixels = value
    End Set
  End Property

#Region "Control Events"
#Region "Event Handlers"
#Region "nudFramerate"
  ''' <summary>
  ''' Frame-rate value captured when the box gains focus, used for change detection the same way
  ''' WorkingNumericUpDownValue is.
  ''' </summary>
  Dim WorkingFramerateValue As Integer
  ''' <summary>
  ''' Records the starting value and selects the text so that typing replaces it.
  ''' </summary>
  Private Sub nudFramerate_Enter(sender As System.Object, e As System.EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    WorkingFramerateValue = CInt(ctrl.Text)
    ctrl.Select(0, ctrl.Text.Length)
  End Sub
  ''' <summary>
  ''' Colours the box yellow while the focused box's text differs from the value it had on entry,
  ''' marking an edit that has not been applied.
  ''' </summary>
  Private Sub nudFramerate_TextChanged(sender As Object, e As EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    If ctrl.Focused And (WorkingFramerateValue.ToString <> ctrl.Text) Then
      ctrl.BackColor = Color.Yellow
    Else
      ctrl.BackColor = Color.White
    End If
  End Sub
  ''' <summary>
  ''' Pressing Enter applies the edit at once by running the Validating logic, without waiting for
  ''' focus to leave.
  ''' </summary>
  Private Sub nudFramerate_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
    If e.KeyCode = Keys.Enter Then
      Dim ctrl = DirectCast(sender, NumericUpDown)
      nudFramerate_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End If
  End Sub
  ''' <summary>
  ''' Applies a typed frame rate: rounds to a whole number, exits if unchanged since entry, clamps
  ''' to 1-15, then writes DesiredFrameRate and records the new starting value. Non-numeric text
  ''' skips straight to restoring the text from the current Value.
  ''' </summary>
  Private Sub nudFramerate_Validating(sender As System.Object, e As System.ComponentModel.CancelEventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    ctrl.BackColor = Color.White
    If IsNumeric(ctrl.Text) Then
      ' Rounds through zero-decimal text: 6.7 becomes 7.
      Dim value As Decimal = CDec(ctrl.Text).ToString("F0")
      ' An unchanged value returns before DesiredFrameRate is written, so validating again costs
      ' nothing.
      If value = WorkingFramerateValue Then
        ctrl.BackColor = Color.White
        Exit Sub
      End If
      If value < ctrl.Minimum Then
        ctrl.Value = ctrl.Minimum
      ElseIf value > ctrl.Maximum Then
        ctrl.Value = ctrl.Maximum
      ElseIf value <> CDec(ctrl.Text) Or value <> ctrl.Value Then
        ctrl.Value = value
      End If
    End If
    ' Resets the displayed text to the accepted Value, discarding text that was not numeric or was
    ' out of range.
    ctrl.Text = ctrl.Value
    ctrl.BackColor = Color.White
    WorkingFramerateValue = CInt(nudFramerate.Value)
    DriverMgr.singleton.drv_camera.DesiredFrameRate = WorkingFramerateValue
  End Sub
#End Region
#Region "nudExposure & nudExposure2"
  ''' <summary>
  ''' Captures the box's starting value for change detection. This field is shared with the other
  ''' numeric boxes.
  ''' </summary>
  Private Sub nudExposure_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    WorkingNumericUpDownValue = CDec(ctrl.Text)
    ctrl.Select(0, ctrl.Text.Length)
  End Sub
  ''' <summary>
  ''' Yellow marks an unapplied edit, as in the frame-rate handler.
  ''' </summary>
  Private Sub nudExposure_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    If ctrl.Focused And (WorkingNumericUpDownValue.ToString <> ctrl.Text) Then
      ctrl.BackColor = Color.Yellow
    Else
      ctrl.BackColor = Color.White
    End If
  End Sub
  Private Sub nudExposure_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
    If e.KeyCode = Keys.Enter Then
      Dim ctrl = DirectCast(sender, NumericUpDown)
      nudExposure_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End If
  End Sub
  ''' <summary>
  ''' Applies a typed exposure for either exposure box. It rounds to the box's decimals, exits if
  ''' the value equals the one on entry, and clamps to the box range. It then syncs the matching
  ''' track bar and sends the value to the camera through UpdateExposure or UpdateExposure2.
  ''' </summary>
  Private Sub nudExposure_Validating(sender As System.Object, e As System.ComponentModel.CancelEventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    ctrl.BackColor = Color.White
    If IsNumeric(ctrl.Text) Then
      ' Rounding goes through text: with one decimal, 42.36 becomes 42.4.
      Dim value As Decimal = CDec(ctrl.Text).ToString("F" & ctrl.DecimalPlaces)
      If value = WorkingNumericUpDownValue Then
        ctrl.BackColor = Color.White
        Exit Sub
      End If
      ' Out-of-range values are clamped: 120 becomes the box maximum, which is 100 by default for
      ' a NumericUpDown.
      If value < ctrl.Minimum Then
        ctrl.Value = ctrl.Minimum
      ElseIf value > ctrl.Maximum Then
        ctrl.Value = ctrl.Maximum
      ElseIf value <> CDec(ctrl.Text) Or value <> ctrl.Value Then
        ctrl.Value = value
      End If
    End If
    ctrl.Text = ctrl.Value
    ctrl.BackColor = Color.White
    WorkingNumericUpDownValue = ctrl.Value
    If ctrl Is nudExposure Then
      tbarExposure.Value = ctrl.Value * 10
      UpdateExposure(ctrl.Value)
    ElseIf ctrl Is nudExposure2 Then
      tbarExposure2.Value = ctrl.Value * 10
      UpdateExposure2(ctrl.Value)
    End If
    ' Saves to the user configuration only when dual exposure is off, so switching between the two
    ' dual exposures does not overwrite the saved single exposure.
    If grpDualExposure Is Nothing OrElse Not grpDualExposure.Checked Then
      If ctrl Is nudExposure Then
        UserConfiguration.Singleton.Iris = nudExposure.Value
      ElseIf ctrl Is nudExposure2 Then
        UserConfiguration.Singleton.Iris2 = nudExposure2.Value
      End If
    End If
  End Sub
  ''' <summary>
  ''' Saves the track bar's percent, with one decimal, when the bar loses focus, under the same
  ''' dual-exposure rule as Validating; dragging alone does not save.
  ''' </summary>
  Private Sub tbarExposure_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
    If grpDualExposure Is Nothing OrElse Not grpDualExposure.Checked Then
      If sender Is tbarExposure Then
        UserConfiguration.Singleton.Iris = (tbarExposure.Value / 10).ToString("F1")
      ElseIf sender Is tbarExposure2 Then
        UserConfiguration.Singleton.Iris2 = (tbarExposure2.Value / 10).ToString("F1")
      End If
    End If
  End Sub
  ''' <summary>
  ''' Mirrors a user-moved track bar into its box and the camera. Changes made while the bar has no
  ''' focus are ignored, so values set in code do not come back through here, and nothing is sent
  ''' before the form's handle exists.
  ''' </summary>
  Private Sub tbarExposure_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    If Not Me.IsHandleCreated OrElse Not DirectCast(sender, TrackBar).Focused Then Exit Sub
    If sender Is tbarExposure Then
      ' Track bar tenths become a one-decimal percent: 334 gives 33.4.
      nudExposure.Value = (tbarExposure.Value / 10).ToString("F1")
      UpdateExposure(nudExposure.Value)
    ElseIf sender Is tbarExposure2 Then
      nudExposure2.Value = (tbarExposure2.Value / 10).ToString("F1")
      UpdateExposure2(nudExposure2.Value)
    End If
  End Sub
#End Region
#Region "nudGain"
  ''' <summary>
  ''' The gain box handlers follow the same pattern as the exposure boxes and share
  ''' WorkingNumericUpDownValue with them.
  ''' </summary>
  Private Sub nudGain_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    WorkingNumericUpDownValue = CDec(ctrl.Text)
    ctrl.Select(0, ctrl.Text.Length)
  End Sub
  Private Sub nudGain_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    If ctrl.Focused And (WorkingNumericUpDownValue.ToString <> ctrl.Text) Then
      ctrl.BackColor = Color.Yellow
    Else
      ctrl.BackColor = Color.White
    End If
  End Sub
  Private Sub nudGain_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
    If e.KeyCode = Keys.Enter Then
      Dim ctrl = DirectCast(sender, NumericUpDown)
      nudGain_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End If
  End Sub
  ''' <summary>
  ''' Applies a typed gain after the same rounding, unchanged check and clamping as for exposure. It
  ''' then updates the track bar, the camera's Gain property and the saved configuration, saving
  ''' regardless of dual exposure.
  ''' </summary>
  Private Sub nudGain_Validating(sender As System.Object, e As System.ComponentModel.CancelEventArgs)
    Dim ctrl = DirectCast(sender, NumericUpDown)
    ctrl.BackColor = Color.White
    If IsNumeric(ctrl.Text) Then
      Dim value As Decimal = CDec(ctrl.Text).ToString("F" & ctrl.DecimalPlaces)
      If value = WorkingNumericUpDownValue Then
        ctrl.BackColor = Color.White
        Exit Sub
      End If
      If value < ctrl.Minimum Then
        ctrl.Value = ctrl.Minimum
      ElseIf value > ctrl.Maximum Then
        ctrl.Value = ctrl.Maximum
      ElseIf value <> CDec(ctrl.Text) Or value <> ctrl.Value Then
        ctrl.Value = value
      End If
    End If
    ctrl.Text = ctrl.Value
    ctrl.BackColor = Color.White
    WorkingNumericUpDownValue = ctrl.Value
    tbarGain.Value = nudGain.Value * 10
    DriverMgr.singleton.drv_camera.global_properties("Gain").set(nudGain.Value)
    UserConfiguration.Singleton.Gain = nudGain.Value
  End Sub
  ''' <summary>
  ''' Saves the track bar's gain percent when the bar loses focus.
  ''' </summary>
  Private Sub tbarGain_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
    UserConfiguration.Singleton.Gain = (tbarGain.Value / 10).ToString("F1")
  End Sub
  ''' <summary>
  ''' Each focused track bar change writes the gain to the box, the configuration and the camera.
  ''' </summary>
  Private Sub tbarGain_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    If Not Me.IsHandleCreated OrElse Not tbarGain.Focused Then Exit Sub
    nudGain.Value = (tbarGain.Value / 10).ToString("F1")
    UserConfiguration.Singleton.Gain = nudGain.Value
    DriverMgr.singleton.drv_camera.global_properties("Gain").set(nudGain.Value)
  End Sub
#End Region

#End Region

#Region "Non-Event Handlers"
#Region "UpdateExposure"
  ''' <summary>
  ''' Sends the second exposure to the camera. This is allowed only on left/right front/back DIC
  ''' equipment with that camera grouping, and only for values of 0-100. The value is scaled by
  ''' BrightnessParameter_ScaleFactor before ShutterSpeed2 is written, the label shows its time, and
  ''' both percents are reported.
  ''' </summary>
  Private Sub UpdateExposure2(value As Single)
    Select Case AnalysisEngine.singleton.Equipment
      Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
        If DriverMgr.singleton.drv_camera.DICCameraGroup <> ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
          Throw New Exception("UpdateExposure2 method only supported when running DICCameraGroup LeftRightFrontBack.")
        End If
      Case Else
        Throw New Exception("UpdateExposure2 method only supported on DIC equipment.")
    End Select
    If value < 0 Or value > 100 Then
      Throw New Exception("Value allowable range is 0-100")
    End If
    mPercentExposure2 = value
    ' Reading the scale factor here also refreshes the cached limits that ExposureTime uses
    ' further down.
    DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed2").set(value * BrightnessParameter_ScaleFactor)
    Dim fps As String
    If DriverMgr.singleton.drv_camera.global_properties.exists(ICameraDriver.PropertyName.AbsoluteExposureTime) Then
      ' The frame rate shown is the lower of the desired rate and the camera's maximum for the
      ' second exposure.
      Dim frameRate = Math.Min(DriverMgr.singleton.drv_camera.DesiredFrameRate, DriverMgr.singleton.drv_camera.MaxFrameRate2)
      fps = " (" & frameRate.ToString("F1") & " fps)"
    End If
    lblExposure2Ms.Text = ExposureTime(value) & " ms" & fps

    RaiseEvent BrightnessParameterUpdated(Me, mPercentExposure, mPercentExposure2)
  End Sub
  ''' <summary>
  ''' Sends the first exposure to the camera as percent * BrightnessParameter_ScaleFactor, updates
  ''' the exposure-time text, refreshes the dual exposure buttons and raises
  ''' BrightnessParameterUpdated. For example, 50 percent with a factor of 0.08 writes 4.0 to
  ''' ShutterSpeed.
  ''' </summary>
  Private Sub UpdateExposure(value As Single)
    If value < 0 Or value > 100 Then
      Throw New Exception("Value allowable range is 0-100")
    End If
    mPercentExposure = value
    DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").set(value * BrightnessParameter_ScaleFactor)
    If DriverMgr.singleton.drv_camera.global_properties.exists(ICameraDriver.PropertyName.AbsoluteExposureTime) Then
      Dim fps As String
      Select Case AnalysisEngine.singleton.Equipment
        ' LM and solder inspection equipment report the change and return early, so their time
        ' text and the dual exposure buttons are not updated here.
        Case AnalysisEngine.Equipment_t.LM_Recipe, AnalysisEngine.Equipment_t.LM_45_50cm_80MHz_Recipe, AnalysisEngine.Equipment_t.Solder_Inspection_Recipe
          RaiseEvent BrightnessParameterUpdated(Me, value, Nothing)
          Exit Sub
        ' The listed equipment shows the time without a frame-rate suffix; other equipment appends
        ' the lower of the desired and maximum frame rate.
        Case AnalysisEngine.Equipment_t.DIC1_Recipe, AnalysisEngine.Equipment_t.DIC2_Recipe, AnalysisEngine.Equipment_t.SMT_Recipe, AnalysisEngine.Equipment_t.CH_Recipe, AnalysisEngine.Equipment_t.SMT_Camber_Recipe
        Case Else
          Dim frameRate = Math.Min(DriverMgr.singleton.drv_camera.DesiredFrameRate, DriverMgr.singleton.drv_camera.MaxFrameRate)
          fps = " (" & frameRate.ToString("F1") & " fps)"
      End Select
      ' In left/right front/back grouping the time goes to the group's own label; otherwise it
      ' goes to the status strip.
      If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe OrElse AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe Then
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
          lblExposureMs.Text = ExposureTime(value) & " ms" & fps
        Else
          tsslExposureTimeAndFramerate.Text = "Exposure Time: " & ExposureTime(value) & " ms" & fps
        End If
      Else
        tsslExposureTimeAndFramerate.Text = "Exposure Time: " & ExposureTime(value) & " ms" & fps
      End If
    End If
    ' With dual exposure on, the buttons of the exposure currently shown are disabled and the
    ' others enabled. The comparison is in tenths: a track bar at 250 matches Exposure 1 = 25.
    If Not grpDualExposure Is Nothing AndAlso grpDualExposure.Checked Then
      Dim disable1 As Boolean
      If tbarExposure.Value = mExposure1 * 10 Then
        disable1 = True
      End If
      btnShowExposure1.Enabled = Not disable1
      btnSetExposure1.Enabled = Not disable1
      Dim disable2 As Boolean
      If tbarExposure.Value = mExposure2 * 10 Then
        disable2 = True
      End If
      btnShowExposure2.Enabled = Not disable2
      btnSetExposure2.Enabled = Not disable2
    End If
    ' Both percents are reported only in left/right front/back grouping; elsewhere the second is
    ' Nothing.
    Select Case AnalysisEngine.singleton.Equipment
      Case AnalysisEngine.Equipment_t.DIC_LR_FB_Recipe, AnalysisEngine.Equipment_t.DIC_LR_FB_CH_Recipe
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
          RaiseEvent BrightnessParameterUpdated(Me, mPercentExposure, mPercentExposure2)
        Else
          RaiseEvent BrightnessParameterUpdated(Me, value, Nothing)
        End If
      Case Else
        RaiseEvent BrightnessParameterUpdated(Me, value, Nothing)
    End Select
  End Sub
#End Region
  ''' <summary>
  ''' Highlight toggles apply to the driver at once and are saved to the user configuration.
  ''' </summary>
  Private Sub chkSaturated_Click(ByVal sender As Object, ByVal e As EventArgs)
    DriverMgr.singleton.drv_camera.ShowSaturatedPixels = chkSaturated.Checked
    UserConfiguration.Singleton.ColorSaturatedPixels = chkSaturated.Checked
  End Sub
  Private Sub chkDark_Click(ByVal sender As Object, ByVal e As EventArgs)
    DriverMgr.singleton.drv_camera.ShowDarkPixels = chkDark.Checked
    UserConfiguration.Singleton.ColorDarkPixels = chkDark.Checked
  End Sub
  ''' <summary>
  ''' Ignored while the form is hidden; otherwise Invoke runs the handler on the form's thread and
  ''' waits for it. Changes that happen while the form is hidden leave the enabled state as it was.
  ''' </summary>
  Private Sub Engine_CAMERA_LIVE_ON(ByVal e As EventNoData)
    If Not Visible Then Exit Sub
    Invoke(New EventMgr.CAMERA_LIVE_ON_delegate(AddressOf Engine_CAMERA_LIVE_ON_Handler), New Object() {e})

  End Sub
  ''' <summary>
  ''' Live grabbing on enables the highlight and exposure groups; the gain and frame-rate controls
  ''' are not affected.
  ''' </summary>
  Private Sub Engine_CAMERA_LIVE_ON_Handler(ByVal e As EventNoData)
    grpHighlightPixels.Enabled = True
    grpExposure.Enabled = True
    If grpExposure2 IsNot Nothing Then grpExposure2.Enabled = True
  End Sub
  ''' <summary>
  ''' Same hidden-form check and Invoke as the live-on handler.
  ''' </summary>
  Private Sub Engine_CAMERA_LIVE_OFF(ByVal e As EventNoData)
    If Not Visible Then Exit Sub
    Invoke(New EventMgr.CAMERA_LIVE_OFF_delegate(AddressOf Engine_CAMERA_LIVE_OFF_Handler), New Object() {e})

  End Sub
  ''' <summary>
  ''' Live grabbing off disables the highlight and exposure groups.
  ''' </summary>
  Private Sub Engine_CAMERA_LIVE_OFF_Handler(ByVal e As EventNoData)
    grpHighlightPixels.Enabled = False
    grpExposure.Enabled = False
    If grpExposure2 IsNot Nothing Then grpExposure2.Enabled = False
  End Sub

  ''' <summary>
  ''' With HideOnClose the close is cancelled and the form is only hidden; otherwise it is hidden
  ''' and then closes.
  ''' </summary>
  Private Sub frmCameraControl_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    e.Cancel = mHideOnClose
    Hide()
  End Sub

  ''' <summary>
  ''' Saves the user configuration whenever the form loses activation, so edits persist even if the
  ''' form is only hidden.
  ''' </summary>
  Private Sub frmCameraControl_Deactivate(sender As Object, e As System.EventArgs) Handles Me.Deactivate
    UserConfiguration.Singleton.Save()
  End Sub
  ''' <summary>
  ''' Handles two window messages itself before default processing.
  ''' </summary>
  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    'If may be necessary to add handling of other windows messages, documented at https://www.pinvoke.net/default.aspx/Enums/WindowsMessages.html
    Const WM_MOUSEACTIVATE As Integer = &H21 'Sent when the window is inactive and the user presses a mouse button in it.
    Const WM_NCLBUTTONDBLCLK As Integer = &HA3 'Sent when the non-client area is double-clicked with the left mouse button. The WParam indicates where on our window was clicked

    Select Case m.Msg
      Case WM_MOUSEACTIVATE
        ' A click on the inactive form also gives it focus.
        If Not Focused Then
          Focus()
        End If
      Case WM_NCLBUTTONDBLCLK
        Select Case m.WParam.ToInt32()
          ' Returning before the base call stops Windows from maximizing or restoring the window
          ' on a caption double-click.
          Case 2 'HTCAPTION, the user double-clicked on the titlebar(2)
            Exit Sub 'ignore it by exiting immediately
        End Select
    End Select
    MyBase.WndProc(m)
  End Sub
  ''' <summary>
  ''' Any maximized state is undone when the form is activated.
  ''' </summary>
  Private Sub frmCameraControl_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    If WindowState = FormWindowState.Maximized Then WindowState = FormWindowState.Normal
  End Sub

  ''' <summary>
  ''' Selects the whole exposure text on focus so typing replaces it; only nudExposure uses this
  ''' handler.
  ''' </summary>
  Private Sub nudIris_GotFocus(sender As Object, e As EventArgs)
    nudExposure.Select(0, nudExposure.Text.Length)
  End Sub

  ''' <summary>
  ''' Same hidden-form check and Invoke as the camera-live handlers.
  ''' </summary>
  Private Sub Engine_ENGINE_STATE_CHANGED(ByVal e As EventEngineStateChanged)
    If Not Me.Visible Then Exit Sub
    Me.Invoke(New EventMgr.ENGINE_STATE_CHANGED_delegate(AddressOf Engine_ENGINE_STATE_CHANGED_Handler), New Object() {e})
  End Sub
  ''' <summary>
  ''' The whole form can be used only while the engine is idle.
  ''' </summary>
  Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As EventEngineStateChanged)
    If e.state = AnalysisEngine.State_t.Idle Then
      Enabled = True
    Else
      Enabled = False
    End If
  End Sub
#End Region
#End Region
#End Region

End Class
