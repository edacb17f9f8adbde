' Checks that the instrument, the recipe and the user settings allow a thermal profile to run. It
' then shows the profile setup dialog and applies the accepted choices to the temperature
' controller driver, the thermal profiler and the stored user configuration. Next it builds a
' working recipe with its output configurations and hands it to the recipe processor. Finally it
' starts either a part-tracking acquisition or the profile itself, in manual or automatic form.
' Every pre-dialog check leaves through an early exit after a message box, and a cancelled dialog
' applies nothing. The work after the dialog runs in a fixed order: driver and profiler settings,
' saving the configuration, building the recipe, then a last OkToStart gate. State is shared
' through the DriverMgr, UserConfiguration, RecipeProcessor and ThermalProfiler singletons and the
' form fields mRecipe, myLoadedInputProfile and mAutomatedProfileActions.
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports System.IO
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Engine
Imports VelmeRel.Utility.units
Imports VelmeRel.Utility
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Processing
Imports Velmerel.StudioControls.frmMultiROIDIsplay
Imports VelmeRel.PartTracking
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Recipe.ROI
Imports System.Management
Imports VelmeRel.Devices.AXP_PLC
Imports System.Text.RegularExpressions

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs on the UI thread and shows modal dialogs, so every refusal is reported to the operator
    ''' rather than thrown. The one exception is a missing mRecipe, which throws. Before the setup
    ''' dialog the method changes no driver or configuration state, apart from storing
    ''' PositionAvailable.
    ''' </summary>
    Public Sub StartProfile()
        ' The main form is looked up by name among the open forms. If it is not open, the
        ' accuracy-check restriction is skipped rather than treated as an error.
        Dim mainForm As frmMain = DirectCast(Application.OpenForms("frmMain"), frmMain)
        If Not mainForm Is Nothing Then
            If mainForm.AccuracyCheckMode Then
                MessageBox.Show("The temperature profile cannot be started when Surface Measurement is configured for 'Accuracy Check' measurements.", "Software Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        Dim IsQuickstart As Boolean = False

        ' The stage checks run only when the fringe motion driver's name does not contain
        ' "simulation", compared without regard to case. The near limit is checked first and the
        ' far limit second. The position window is checked only when the stage is homed, so an
        ' unhomed stage with no tripped limit passes this block.
        If Not DirectCast(DriverMgr.singleton.drv_fringe_motion, Drivers.IDriver).name.ToLower.Contains("simulation") Then
            If DriverMgr.singleton.drv_fringe_motion.near_limit_tripped Then
                MessageBox.Show("Cannot start a profile with sample position at the bottom limit of travel.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            ElseIf DriverMgr.singleton.drv_fringe_motion.far_limit_tripped Then
                MessageBox.Show("Cannot start a profile with sample position at the top limit of travel.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            ElseIf DriverMgr.singleton.drv_fringe_motion.homed Then
                Dim CurrentPosition As Single_w_length = DriverMgr.singleton.drv_fringe_motion.abs_pos
                ' Both thresholds are fixed in mil and compared through Single_w_length. Only the
                ' messages convert them into the user's sample position units, so the rule does
                ' not depend on the display unit. For example, with millimeter units the 25 mil
                ' limit is shown as 0.635. Below 25 mil is a hard stop, above 2000 mil asks for
                ' confirmation, and positions in between pass silently.
                Dim profilewarningposition As Single_w_length = New Single_w_length(25.0F, units.length.mil)
                Dim topoftravelfreeboard As Single_w_length = New Single_w_length(2000.0F, units.length.mil)
                Dim samplepositionunits As Length = New Length(UserConfiguration.Singleton.SamplePositionUnits.ToString)
                If CurrentPosition < profilewarningposition Then
                    MessageBox.Show("Cannot start a profile with the sample position below " & profilewarningposition.val_as(samplepositionunits) & " " & samplepositionunits.plural_name & ".", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf CurrentPosition > topoftravelfreeboard Then
                    If MessageBox.Show("Starting a profile with the sample position above " & topoftravelfreeboard.val_as(samplepositionunits) & " " & samplepositionunits.plural_name & " is not recommended due to potential interference with stage top of travel." & vbLf & vbLf & "Continue anyway?", "Hardware Configuration Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' The lid checks are keyed on BasePlatform, not Equipment. Each looks for its warning code
        ' in the driver manager's current warning list, and any single match blocks the start. The
        ' oven lid is tested before the glass lid, so with both open only the oven message
        ' appears.
        Select Case AnalysisEngine.singleton.BasePlatform
            Case AnalysisEngine.Equipment_t.ShadowMoire_ADV, AnalysisEngine.Equipment_t.AdvancedShadowMoire, AnalysisEngine.Equipment_t.Shadow_Moire, AnalysisEngine.Equipment_t.BLR2
                Dim oDrvWarning As List(Of DriverMessage) = DriverMgr.singleton.WarningMessages
                If oDrvWarning.Where(Function(x) (x.Code = BLR_WNG.WARNING_OVEN_LID_OPEN)).Any Then
                    MessageBox.Show("The temperature profile cannot be started with the oven lid open.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
                Dim oDrvWarningGlass As List(Of DriverMessage) = DriverMgr.singleton.WarningMessages
                If oDrvWarningGlass.Where(Function(x) (x.Code = BLR_WNG.WARNING_GLASS_LID_OPEN)).Any Then
                    MessageBox.Show("The temperature profile cannot be started with the glass lid open.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
        End Select

        ' The loader position is enforced only when the module loader controls report Initialized.
        ' On uninitialized controls this check passes, and the message names the equipment value
        ' as text.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.Merlin, AnalysisEngine.Equipment_t.DFP2
                If Globals.Singleton.ModuleLoaderControls.Initialized Then
                    If Globals.Singleton.ModuleLoaderControls.LoaderPosition <> ModuleLoaderControls.LoaderPositionValue.Load Then
                        MessageBox.Show("The temperature profile cannot be started until the " & AnalysisEngine.singleton.Equipment.ToString & " module is positioned over the oven.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If
        End Select


        ' Everything in this block is skipped for Craig and Merlin equipment: the
        ' measurement-range check, the recipe requirement, the quickstart flag and the ROI
        ' requirement.
        If AnalysisEngine.singleton.Equipment <> AnalysisEngine.Equipment_t.Craig And AnalysisEngine.singleton.Equipment <> AnalysisEngine.Equipment_t.Merlin Then
            ' A returned value means the support is out of range, and its sign picks the wording.
            ' For example, a value of -3 gives "too low" and "Raise", while any value of zero or
            ' above gives "too high" and "Lower". The target position is converted to the motion
            ' control's position unit and passed through CInt, so the message shows a whole
            ' number.
            Dim measurementProblem As Single_w_length = Globals.Singleton.MotionControl.OutsideAllowableMeasurementPositionRange
            If Not measurementProblem Is Nothing Then
                Dim Direction As String = "too high"
                Dim ActionDirection As String = "Lower"
                If measurementProblem.val < 0 Then
                    Direction = "too low"
                    ActionDirection = "Raise"
                End If
                MessageBox.Show("The sample support is positioned " & Direction & " to take a measurement." & vbLf & ActionDirection & " the sample support to absolute position " & CInt(Globals.Singleton.MotionControl.MeasurementPosition.val_as(Globals.Singleton.MotionControl.PositionUnit)) & Globals.Singleton.MotionControl.PositionUnit.plural_name, "Acquisition Setup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' A missing recipe at this point throws instead of showing a message box, which
            ' separates a program state error from an operator error.
            If mRecipe Is Nothing Then Throw (New System.Exception("Recipe is nothing."))
            ' Quickstart is true only when the recipe tool is in RecipeSetup mode on equipment
            ' other than Craig and Merlin. It is passed to the setup dialog's constructor.
            If mRecipeTool.Mode = RecipeTool.ModeValue.RecipeSetup Then
                IsQuickstart = True
            End If

            ' An ROI is required unless part tracking is both available and enabled. The count
            ' compares exact runtime types, so an object of a type derived from ROI would not
            ' satisfy the rule. The test walks the descendants of mRecipe.OnDemand.
            If Not PartTrackingAvailable Then
                If Not DirectCast(mRecipe.OnDemand, AnalysisRecipeBase).Descendants.Where(Function(x) x.GetType Is GetType(VelmeRel.Recipe.ROI)).Count > 0 Then
                    MessageBox.Show("At least 1 roi must exist before a profile can started.", "Start Profile Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            Else
                If Not Globals.Singleton.PartTrackingForm.PartTrackingEnabled Then
                    If Not DirectCast(mRecipe.OnDemand, AnalysisRecipeBase).Descendants.Where(Function(x) x.GetType Is GetType(VelmeRel.Recipe.ROI)).Count > 0 Then
                        MessageBox.Show("At least 1 roi must exist before a profile can started.", "Start Profile Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' PositionAvailable is read from the part motion driver, which is separate from the fringe
        ' motion driver checked above. It is reused below for the initial-height comparison.
        PositionAvailable = DriverMgr.singleton.drv_part_motion.homed
        If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Lower_Raise_Stage_Sample) And Not PositionAvailable Then
            MessageBox.Show("The current profile contains Lower / Raise commands and cannot be run until the motion system is homed.", "Start Profile Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The initial height and the top heater feedback thermocouple come from the recipe's
        ' profile when there is one, and otherwise from the loaded input profile. If neither
        ' exists, both stay Nothing and the height check and the dialog default are skipped.
        Dim InitialHeight As Single_w_length = Nothing
        Dim eFirstTopHeaterFeedbackTC As InputProfileStep.FeedbackThermocoupleValue? = Nothing
        If Not mRecipe Is Nothing AndAlso Not mRecipe.Profile Is Nothing Then
            InitialHeight = mRecipe.Profile.InitialHeight
            eFirstTopHeaterFeedbackTC = mRecipe.Profile.TopHeaterFeedbackTC
        ElseIf Not myLoadedInputProfile Is Nothing Then
            InitialHeight = myLoadedInputProfile.InitialHeight
            eFirstTopHeaterFeedbackTC = myLoadedInputProfile.TopHeaterFeedbackTC
        End If
        If Not InitialHeight Is Nothing Then
            Dim PosUnits As New units.length(UserConfiguration.Singleton.SamplePositionUnits.ToString)
            If PositionAvailable Then
                Dim CurrentPosition As Single_w_length = DriverMgr.singleton.drv_part_motion.abs_pos
                ' The tolerance is a fixed 5 mil, computed in mil whatever the display unit. For
                ' example, an initial height of 100 mil with the stage at 103 mil passes silently,
                ' while 106 mil asks for confirmation. The prompt shows both values in the user's
                ' sample position units.
                If Math.Abs(CurrentPosition.val_as(length.mil) - InitialHeight.val_as(length.mil)) > 5.0F Then
                    Const warning As String = "The profile specifies an Initial Sample Height of {0}{1}" & vbLf & "but the current position is {2}{3}." & vbLf & vbLf & "Continue anyway?"
                    Dim sMessage As String = String.Format(warning, InitialHeight.val_as(PosUnits), DirectCast(PosUnits, unit).plural_name, CurrentPosition.val_as(PosUnits), DirectCast(PosUnits, unit).plural_name)
                    If Not String.IsNullOrWhiteSpace(sMessage) Then
                        If MessageBox.Show(sMessage, "Start Profile Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' When the profile sets an initial height but the stage is not homed, the position
                ' cannot be compared, so the operator always gets a Yes/No prompt.
                Dim sMessage As String = "The profile includes an Initial Sample Height setting but the" & vbLf & "current position cannot be verified as the motion system has not been homed." & vbLf & vbLf & "Continue anyway?"
                If MessageBox.Show(sMessage, "Start Profile Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
                    Exit Sub
                End If
            End If
        End If

        ' For this equipment group the lateral resolution must be assigned first, then the Z
        ' calibration must exist, in that order. The dual-phase reminder appears only under the
        ' internal license and only when averaging is on, and it never blocks the start by itself.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2
                If UserConfiguration.Singleton.LateralResolution Is Nothing Then
                    MessageBox.Show("The system requires a Lateral Resolution assignment and calibration before a profile can be started.", "Start Profile Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf Globals.Singleton.DfpZcalibration Is Nothing Then
                    MessageBox.Show("The system must be calibrated at the current Lateral Resolution before a profile can be started.", "Acquisition Setup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf VelmeRel.License.LicenseCheck.VelmeRel_Internal_License Then
                    If Globals.Singleton.DualPhaseAveraging Then
                        If MessageBox.Show("Note that DFP Dual Phase Calculation is active." & vbLf & vbLf & "Continue anyway?", "Start Profile Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
                            Exit Sub
                        End If
                    End If

                End If

        End Select


        ' The setup dialog is built and configured in full before it is shown. The visibility and
        ' support flags set here are read back after OK to decide which driver properties get
        ' written.
        Dim frmProfileSetup2 As New frmProfileSetup(IsQuickstart)
        frmProfileSetup2.AutomatedProfileActions = mAutomatedProfileActions
        ' The dialog's default feedback thermocouple is set only when a profile supplied one.
        ' Otherwise the dialog keeps its own default.
        If Not eFirstTopHeaterFeedbackTC Is Nothing Then frmProfileSetup2.DefaultTopHeaterFeedbackThermocouple = eFirstTopHeaterFeedbackTC
        Select Case AnalysisEngine.singleton.BasePlatform
            Case AnalysisEngine.Equipment_t.AdvancedShadowMoire, AnalysisEngine.Equipment_t.BLR2
                'ThermocoupleResponseVisible property still needs to be set on AdvancedShadowMoire unless thermal profile controls 
                'have been updated to respond to change of thermalsource_t.
            Case Else
                ' Visibility follows whether the temperature controller driver exposes a
                ' ThermocoupleResponseMode global property. The same flag later gates writing that
                ' property.
                frmProfileSetup2.ThermocoupleResponseVisible = DirectCast(DriverMgr.singleton.drv_temperature_controller, IDriver).global_properties.exists(Drivers.ITemperatureController.PropertyName.ThermocoupleResponseMode)
        End Select

        frmProfileSetup2.BlowerExhaustGateConfigurationVisible = DriverMgr.singleton.drv_temperature_controller.GateBehaviorSupported

        ' For the ShadowMoire_ADV, AdvancedShadowMoire and BLR2 platforms, oven parameters and the
        ' exhaust-while-heating option appear only when the thermal source is
        ' SampleOnlyOvenOnline. The PID power mode additionally requires the ShadowMoire_ADV
        ' platform. On all other platforms the power output limit controls follow driver support,
        ' and the unresponsive thermocouple option appears only on Shadow_Moire.
        Select Case AnalysisEngine.singleton.BasePlatform
            Case AnalysisEngine.Equipment_t.ShadowMoire_ADV, AnalysisEngine.Equipment_t.AdvancedShadowMoire, AnalysisEngine.Equipment_t.BLR2
                If Globals.Singleton.ThermalSource = AnalysisEngine.ThermalSource_t.SampleOnlyOvenOnline Then
                    frmProfileSetup2.OvenParametersVisible = True
                    frmProfileSetup2.AllowExhaustOnWhileHeatingOptionVisible = DriverMgr.singleton.drv_temperature_controller.ExhaustPowerSupported
                    If AnalysisEngine.singleton.BasePlatform = AnalysisEngine.Equipment_t.ShadowMoire_ADV Then frmProfileSetup2.PidPowerModeVisible = True
                End If
                frmProfileSetup2.UnresponsiveThermocoupleBehaviorOptionVisible = True
            Case Else
                frmProfileSetup2.PowerOutputLimitControlsVisible = DriverMgr.singleton.drv_temperature_controller.OutputLimitSupported
                Select Case AnalysisEngine.singleton.BasePlatform
                    Case AnalysisEngine.Equipment_t.Shadow_Moire
                        frmProfileSetup2.UnresponsiveThermocoupleBehaviorOptionVisible = True
                End Select
        End Select

        ' Manual mode renames the dialog, disables control criteria and, below, turns off profile
        ' gauges. The same tsmiManualMode state later chooses start_manual over start.
        If tsmiManualMode.Checked Then
            frmProfileSetup2.Text = "Manual Profile Setup"
        End If
        frmProfileSetup2.ControlCriteriaEnabled = Not tsmiManualMode.Checked

        'profile gauge inclusion is supported if the user does not check the manual profile option.
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Craig Or AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Merlin Then
            ' On Craig and Merlin, gauges come from the loaded input profile when one exists and
            ' the XY settings are hidden. On other equipment, gauges come from mRecipe.Profile and
            ' the common pin 1, measured side and interface settings are copied from the recipe.
            frmProfileSetup2.XYSettingsVisible = False
            If tsmiManualMode.Checked Then
                frmProfileSetup2.ProfileGaugesSupported = False
            Else
                frmProfileSetup2.ProfileGaugesSupported = True

                If Not myLoadedInputProfile Is Nothing Then
                    frmProfileSetup2.ProfileGauges = myLoadedInputProfile.ProfileGauges
                End If
            End If
        Else
            If tsmiManualMode.Checked Then
                frmProfileSetup2.ProfileGaugesSupported = False
            Else
                frmProfileSetup2.ProfileGaugesSupported = True
                frmProfileSetup2.ProfileGauges = mRecipe.Profile.ProfileGauges
            End If

            frmProfileSetup2.CommonPin1Location = mRecipe.CommonPin1Location
            frmProfileSetup2.CommonMeasuredSide = mRecipe.CommonMeasuredSide
            frmProfileSetup2.CommonInterfaceLocation = mRecipe.CommonInterfaceLocation
        End If

        ' The calculation frequency is given to the dialog only when gauges are supported. After
        ' OK it is read back into mProfileGaugesCalculationFrequency, so the last accepted value
        ' carries over to the next start.
        If frmProfileSetup2.ProfileGaugesSupported Then
            frmProfileSetup2.ProfileGaugeCalculationFrequency = mProfileGaugesCalculationFrequency
        End If

        ' The saved output file format is preset only for equipment outside this list. The
        ' metadata is preset for every equipment type.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin, AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2

            Case Else
                frmProfileSetup2.AutosaveSettings.DataFileSelector.DataFile = UserConfiguration.Singleton.ProfileOutputFileFormat
        End Select
        frmProfileSetup2.AutosaveSettings.Metadata = UserConfiguration.Singleton.Metadata
        ' In manual mode the autosave settings are checked against a minimal profile. It has two
        ' points at 0 °C, at positions 0 and 1, and a Start_Profile action at 0. For most
        ' equipment this profile is imported into a new recipe built from mRecipe.OnDemand with
        ' acquisition groups filtered out, so mRecipe's own nodes are not used for validation.
        If tsmiManualMode.Checked Then
            Dim inputProfile As New VelmeRel.ThermalProfile.InputProfile
            inputProfile.Points.Add(New VelmeRel.ThermalProfile.InputProfilePoint(0, New Single_w_temperature(0, units.temperature.celsius)))
            inputProfile.Points.Add(New VelmeRel.ThermalProfile.InputProfilePoint(1, New Single_w_temperature(0, units.temperature.celsius)))
            inputProfile.ProfileActions.Add(New VelmeRel.ThermalProfile.ProfileAction(0, ProfileActionValue.Start_Profile))
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                    frmProfileSetup2.AutosaveSettings.AkxRecipeForValidation = DicRecipe(inputProfile)
                Case Else
                    Dim recipe As New akx_recipe()
                    recipe.OnDemand = New AnalysisRecipe(mRecipe.OnDemand, AnalysisRecipeBase.CopyFilter.NoAcquisitionGroups)
                    recipe.ImportProfile(inputProfile, recipe.OnDemand)
                    frmProfileSetup2.AutosaveSettings.AkxRecipeForValidation = recipe
            End Select

        Else
            ' Outside manual mode the autosave settings are checked against the real recipe. On
            ' Craig and Merlin that recipe is derived from the loaded input profile.
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                    frmProfileSetup2.AutosaveSettings.AkxRecipeForValidation = DicRecipe(myLoadedInputProfile)
                Case Else
                    frmProfileSetup2.AutosaveSettings.AkxRecipeForValidation = mRecipe
            End Select
        End If

        ' Everything below runs only when the dialog returns OK. Cancel leaves the drivers, the
        ' profiler and the saved configuration untouched.
        If frmProfileSetup2.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' This lets queued window messages run before the long synchronous setup that follows
            ' on the UI thread.
            Application.DoEvents()
            ' The cooling control window, when it exists, is given the driver's current exhaust
            ' power as an integer.
            If Not mfrmCoolingControl Is Nothing Then
                mfrmCoolingControl.ExhaustPower = CInt(DriverMgr.singleton.drv_temperature_controller.exhaust_power)
            End If
            ' The chosen output format, the metadata and the recent test id go into
            ' UserConfiguration here. They are persisted by the Save call further down, together
            ' with any settings the dialog stored there.
            UserConfiguration.Singleton.ProfileOutputFileFormat = frmProfileSetup2.AutosaveSettings.DataFileSelector.DataFile.Value
            UserConfiguration.Singleton.Metadata = frmProfileSetup2.AutosaveSettings.Metadata
            UserConfiguration.Singleton.AddRecentId(VelmeRel.Algorithms.AcquisitionInfo.UserMetadataProperty.TestId, UserConfiguration.Singleton.Metadata.TestId)
            ' With a lateral resolution, the X and Y resolution and its unit name are published as
            ' global properties. Without one, the values are 1, 1 and "NONE_LENGTH", so lateral
            ' values stay in pixel terms.
            If frmProfileSetup2.LateralResolutionSpecified Then
                ConfigMgr.singleton.global_properties("XRES").set(UserConfiguration.Singleton.LateralResolution.Value.val.Width)
                ConfigMgr.singleton.global_properties("YRES").set(UserConfiguration.Singleton.LateralResolution.Value.val.Height)
                ConfigMgr.singleton.global_properties("RES_UNIT").set(DirectCast(UserConfiguration.Singleton.LateralResolution.Value.unit, VelmeRel.Utility.units.unit).name)
            Else
                ConfigMgr.singleton.global_properties("XRES").set(1)
                ConfigMgr.singleton.global_properties("YRES").set(1)
                ConfigMgr.singleton.global_properties("RES_UNIT").set("NONE_LENGTH")
            End If
            ' The tabs from any earlier run are cleared before the new outputs are configured.
            clear_tabs()
            ' In simulation, each simulated thermocouple property is written only if the driver
            ' exposes it. Randomness is switched on only for a magnitude above zero, and a
            ' magnitude of zero or less switches it off. A simulated camera restarts its image
            ' counter and takes its source images from the first recent folder, matching the phase
            ' file extension.
            If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.Simulation Then
                'Temporary code to preserve repeatability of simulated data.
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.SimulatedThermocouple1Gain) Then DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.SimulatedThermocouple1Gain).set(0.15)
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.SimulatedThermocouple1Offset) Then DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.SimulatedThermocouple1Offset).set(UserConfiguration.Singleton.SimulatedThermocoupleReadingOffset)
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.SimulatedThermocoupleRandomnessMagnitude) Then
                    If UserConfiguration.Singleton.SimulatedThermocoupleRandomness > 0 Then
                        DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.SimulatedThermocoupleRandomnessMagnitude).set(UserConfiguration.Singleton.SimulatedThermocoupleRandomness)
                        DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.SimulatedThermocoupleRandomnessEnabled).set(True)
                    Else
                        DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.SimulatedThermocoupleRandomnessEnabled).set(False)
                    End If
                End If
                If DriverMgr.singleton.drv_camera.Model.ToLower.Contains("simulated") Then
                    SimulatedAcquisitionCount = 0
                    SimulatedCameraImage = Directory.GetFiles(UserConfiguration.Singleton.RecentSimulatedProfilingCameraSourceFileFolder(0), "*." & FileType.Phase.Extension)
                End If
            End If

            ' MTM equipment gets a frame warpage slope, or a zero slope when compensation is off,
            ' and the profiler does not pause after each acquisition. Every other equipment type
            ' sets AutoPauseAfterAcquisition to True.
            If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.MTM Then
                If UserConfiguration.Singleton.CompensateForFrameWarpageDuringProfile Then
                    ThermalProfiler.singleton.SetThermalMotionCoefficients(UserConfiguration.Singleton.FrameWarpageCompensation_SlopePerDegreeC, 1)
                Else
                    ThermalProfiler.singleton.SetThermalMotionCoefficients(New Single_w_length(0, units.length.mil), 1)
                End If
                ThermalProfiler.singleton.AutoPauseAfterAcquisition = False
            Else
                ThermalProfiler.singleton.AutoPauseAfterAcquisition = True
            End If
            ' The value comes from the dialog and is then flagged as changed, a write pattern this
            ' method repeats for every temperature controller global property. The warning-dialog
            ' preference is stored on the form only when the driver has this property.
            If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.UnresponsiveThermocoupleIsAnAlarm) Then
                DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.UnresponsiveThermocoupleIsAnAlarm).set(frmProfileSetup2.UnresponsiveThermocoupleEndsProfile)
                DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.UnresponsiveThermocoupleIsAnAlarm).changed = True
                ShowUnresponsiveThermocoupleWarningDialogs = frmProfileSetup2.ShowUnresponsiveThermocoupleWarningDialogs
            End If

            ' When the dialog gives a non-blank reason for disabling PID power mode, the enum's
            ' zero value is sent instead of the user's configured mode. The driver is updated only
            ' if it reports PidPowerModeSupported.
            If frmProfileSetup2.PidPowerModeVisible Then
                Dim updatedPidPowerMode As PidPowerModeEnum
                If String.IsNullOrWhiteSpace(frmProfileSetup2.PidPowerModeDisabledReason) Then
                    updatedPidPowerMode = UserConfiguration.Singleton.PidPowerMode
                Else
                    updatedPidPowerMode = 0
                End If
                If DriverMgr.singleton.drv_temperature_controller.PidPowerModeSupported Then
                    DriverMgr.singleton.drv_temperature_controller.PidPowerMode = updatedPidPowerMode
                End If
            End If

            ' The limit is written only when the option was visible, the driver exposes the
            ' property, and the dialog value does not compare equal to Nothing.
            If frmProfileSetup2.AllowExhaustOnWhileHeatingOptionVisible Then
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.AllowExhaustOnWhileHeatingLimit) Then
                    If Not frmProfileSetup2.AllowExhaustOnWhileHeatingLimit = Nothing Then
                        DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.AllowExhaustOnWhileHeatingLimit).set(frmProfileSetup2.AllowExhaustOnWhileHeatingLimit)
                        DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.AllowExhaustOnWhileHeatingLimit).changed = True
                    End If
                End If
            End If
            ' The gate behavior and the thermocouple response mode below are taken from
            ' UserConfiguration, not from dialog properties. Each is written only when its option
            ' was visible and the driver exposes the property.
            If frmProfileSetup2.BlowerExhaustGateConfigurationVisible Then
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.BlowerExhaustGateBehavior) Then
                    DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BlowerExhaustGateBehavior).set(UserConfiguration.Singleton.BlowerExhaustGateConfiguration)
                    DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BlowerExhaustGateBehavior).changed = True
                End If
            End If
            If frmProfileSetup2.ThermocoupleResponseVisible Then
                If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.ThermocoupleResponseMode) Then
                    DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.ThermocoupleResponseMode).set(UserConfiguration.Singleton.ThermocoupleResponseMode)
                    DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.ThermocoupleResponseMode).changed = True
                End If
            End If
            ' For the ShadowMoire_ADV, AdvancedShadowMoire and BLR2 platforms, per-profile
            ' automated actions take precedence over the user settings. When the profile automates
            ' the top heater, it is forced on. When the profile loads the feedback offset, the
            ' offset starts at 0. When the profile overrides oven balance, both bottom heaters
            ' start at 100.
            Select Case AnalysisEngine.singleton.BasePlatform
                Case AnalysisEngine.Equipment_t.ShadowMoire_ADV, AnalysisEngine.Equipment_t.AdvancedShadowMoire, AnalysisEngine.Equipment_t.BLR2
                    If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Enable_Top_Heater_Per_Profile) Then
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.TopHeaterEnabled) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterEnabled).set(True)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterEnabled).changed = True
                        End If
                    Else
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.TopHeaterEnabled) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterEnabled).set(UserConfiguration.Singleton.TopHeaterActive)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterEnabled).changed = True
                        End If
                    End If
                    If DriverMgr.singleton.drv_temperature_controller.TopHeaterFeedbackThermocoupleSupported Then
                        DriverMgr.singleton.drv_temperature_controller.TopHeaterFeedbackThermocouple = UserConfiguration.Singleton.TopHeaterFeedbackThermocouple
                    End If

                    If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Load_Top_Heater_Feedback_Thermocouple_Offset_Per_Profile) Then
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.TopHeaterSetpointOffset) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).set(0)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).changed = True
                        End If
                    Else
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.TopHeaterSetpointOffset) Then
                            ' The offset is converted to Celsius and rounded to an integer by
                            ' CInt. For example, 12.6 °C is sent as 13.
                            Dim setpointoffset As Integer = CInt(UserConfiguration.Singleton.TopHeaterSetpointOffset.val_as(units.temperature.celsius))
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).set(setpointoffset)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).changed = True
                        End If
                    End If

                    If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Override_Oven_Balance_Per_Profile) Then
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).set(100)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).changed = True
                        End If
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower).set(100)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower).changed = True
                        End If
                    Else
                        Dim BottomInnerHeaterMaxPower As Integer
                        Dim BottomOuterHeaterMaxPower As Integer

                        ' A Custom oven performance uses the user's own inner and outer limits.
                        ' Any other performance value looks up a predefined inner/outer pair.
                        ' Either way, each limit is written only if the driver exposes it.
                        If UserConfiguration.Singleton.OvenPerformance = AXP2OvenPerformanceValue.Custom Then

                            BottomInnerHeaterMaxPower = UserConfiguration.Singleton.BottomInnerHeaterCustomMaxPower
                            BottomOuterHeaterMaxPower = UserConfiguration.Singleton.BottomOuterHeaterCustomMaxPower

                        Else

                            Dim oPredefinedBottomHeaterInnerOuterMaxPower As BottomHeaterInnerOuterMaxPower
                            oPredefinedBottomHeaterInnerOuterMaxPower = PredefinedBottomHeaterInnerOuterMaxPower(UserConfiguration.Singleton.OvenPerformance)
                            BottomInnerHeaterMaxPower = oPredefinedBottomHeaterInnerOuterMaxPower.Inner
                            BottomOuterHeaterMaxPower = oPredefinedBottomHeaterInnerOuterMaxPower.Outer

                        End If


                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).set(BottomInnerHeaterMaxPower)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).changed = True
                        End If
                        If DriverMgr.singleton.drv_temperature_controller.global_properties.exists(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower) Then
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower).set(BottomOuterHeaterMaxPower)
                            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower).changed = True
                        End If
                    End If

                ' Other platforms only update the status label here. The limit itself is applied
                ' to the driver in the block below.
                Case Else
                    If Not tsslPowerOutputLimit Is Nothing Then
                        If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile) Then
                            tsslPowerOutputLimit.Text = "Power Output Limit: PER PROFILE"
                        Else
                            tsslPowerOutputLimit.Text = "Power Output Limit: " & UserConfiguration.Singleton.PowerOutputLimit
                        End If
                    End If
            End Select

            ' When the profile controls the output limit, the driver starts at 100 percent.
            ' Otherwise it uses the user's limit rounded by CInt. Both cases are logged, and
            ' nothing is written if the driver does not support output limits.
            If DriverMgr.singleton.drv_temperature_controller.OutputLimitSupported Then
                If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile) Then
                    DriverMgr.singleton.drv_temperature_controller.OutputLimit = 100
                    LogFile.info("SurfaceMeasurement", "Resetting Temperature Controller 'OutputLimit' to 100% before start of profile")
                Else
                    DriverMgr.singleton.drv_temperature_controller.OutputLimit = CInt(UserConfiguration.Singleton.PowerOutputLimit)
                    LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'OutputLimit' to " & UserConfiguration.Singleton.PowerOutputLimit & "% before start of profile per user setup")
                End If
            End If


            ' This persists every UserConfiguration change made since the dialog closed, including
            ' the output format, metadata and recent test id.
            UserConfiguration.Singleton.Save()


            ' When the profile supplies its own error band, control criteria are set to NONE. The
            ' user's error band is written in every case. The step time is fixed at 1 second.
            If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Setup_Error_Band) Then
                ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.CONTROL_CRITERIA).set(ThermalProfiler.ControlCriteria_t.NONE)
            Else
                ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.CONTROL_CRITERIA).set(UserConfiguration.Singleton.ControlCriteria)
            End If
            ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.ERROR_BAND).set(UserConfiguration.Singleton.ErrorBand)
            ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.TIME_PER_STEP).set(New Single_w_time(1.0F, units.time.second)) 'previous versions did not know how to process less than 1 second


            ' The recipe processor state left by a previous run is reset here. The part-tracking
            ' branch below sets these fields again when tracking is enabled.
            RecipeProcessor.singleton.TrackedPartsGroup = String.Empty
            RecipeProcessor.singleton.BaselineOccurrence.Clear()
            RecipeProcessor.singleton.PartTracker = Nothing
            RecipeProcessor.singleton.SkipRecipeAnalysis = False
            ' The output configuration locals start empty. Only the non-Craig/Merlin branch fills
            ' them, so on Craig and Merlin they are never attached to the recipe.
            Dim GlobalRecipeOC As New OutputConfigSourceDataBrightness

            Dim tmpRec As akx_recipe
            Dim OCImage As OutputConfigPhaseImage = Nothing
            Dim OCMROAP As OutputConfigAkxPhase = Nothing
            Dim OCMROI As OutputConfigAkxDisp = Nothing
            Dim surfaceGraphOC As OutputConfigSurfaceGraph = Nothing
            Dim ocReport As OutputConfigRecipeReport = Nothing
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                    ' On Craig and Merlin the working recipe comes from the loaded input profile.
                    ' On other equipment it is constructed from mRecipe with the
                    ' NoAcquisitionGroups filter, and all the output setup below is attached to
                    ' tmpRec.
                    tmpRec = DicRecipe(myLoadedInputProfile)
                    RecipeProcessor.singleton.PartTracker = Nothing
                    RecipeProcessor.singleton.SkipRecipeAnalysis = False
                Case Else
                    tmpRec = New akx_recipe(mRecipe, AnalysisRecipeBase.CopyFilter.NoAcquisitionGroups)
                    ' The surface graph is configured but never saved. Its lateral axes switch
                    ' from pixels to length units only when a resolution was specified and the
                    ' user does not ask for pixels. Inches show 2 decimals, millimeters 1, and
                    ' other units keep the default.
                    surfaceGraphOC = New OutputConfigSurfaceGraph
                    surfaceGraphOC.SaveCondition.Add(ConditionList.Never)
                    If frmProfileSetup2.LateralResolutionSpecified And Not UserConfiguration.Singleton.ShowGraphAxesInPixels Then
                        surfaceGraphOC.SceneSettings3D.ShowLateralAxesInPixels = False
                        Dim resUnit As VelmeRel.Utility.units.length = UserConfiguration.Singleton.LateralResolution.Value.unit
                        Select Case resUnit
                            Case units.length.inch
                                surfaceGraphOC.SceneSettings3D.xyDecimalPlaces = 2
                            Case units.length.millimeter
                                surfaceGraphOC.SceneSettings3D.xyDecimalPlaces = 1
                            Case Else
                        End Select
                    End If

                    surfaceGraphOC.FooterTemplate = "<" & Gauges.GaugeName.Coplanarity.ToString & ">"
                    Dim TemperatureTag As String = "<TemperatureReading:F0>"
                    ' The graph title uses the same kind of temperature as the filename template:
                    ' nominal if the template contains a nominal tag, otherwise setpoint if it
                    ' contains a setpoint tag, otherwise the reading. The match ignores case, and
                    ' nominal is tested first.
                    If frmProfileSetup2.AutosaveSettings.FilenameTemplate.ToLower.Contains("<temperaturenominal") Then
                        TemperatureTag = "<TemperatureNominal:F0>"
                    ElseIf frmProfileSetup2.AutosaveSettings.FilenameTemplate.ToLower.Contains("<temperaturesetpoint") Then
                        TemperatureTag = "<TemperatureSetpoint:F0>"
                    End If
                    surfaceGraphOC.TitleTemplate = "<ProfileRuntime:D5>s(" & TemperatureTag & "C)" & vbLf & "<RoiName>"

                    ' The graph is 938 pixels wide. Its height is 507 pixels unless the primary
                    ' screen is exactly 1080 pixels tall, in which case it is 447.
                    Dim maxVerticalPixels As Integer = 507
                    If Screen.PrimaryScreen.Bounds.Height = 1080 Then maxVerticalPixels = 447
                    surfaceGraphOC.SceneSettings3D.GraphSize = New System.Drawing.Size(938, maxVerticalPixels)

                    ' The Z unit is the recipe's data unit when set, otherwise the user's surface
                    ' units. Mil gives 2 decimals, micron gives 1, and any other unit gives 0, the
                    ' default of zprecision.
                    If Not tmpRec.DataUnit Is Nothing Then
                        surfaceGraphOC.SceneSettings3D.zUnit = tmpRec.DataUnit
                    Else
                        surfaceGraphOC.SceneSettings3D.zUnit = units.length.create(UserConfiguration.Singleton.SurfaceUnits.ToString)
                    End If
                    Dim zprecision As Integer
                    Try
                        Select Case CType(surfaceGraphOC.SceneSettings3D.zUnit, units.unit)
                            Case units.length.mil
                                zprecision = 2
                            Case units.length.micron
                                zprecision = 1
                        End Select
                        surfaceGraphOC.SceneSettings3D.zDecimalPlaces = zprecision
                    Catch ex As Exception

                    End Try


                    ' Save conditions come from the RTA setting only in RecipeSetup mode. Values 0
                    ' to 2 add failure, warning, or failure-or-warning. Values 3 to 6 add pass
                    ' alongside failure, nothing, warning, or failure-or-warning, so 4 adds pass
                    ' alone. Any other value, or any other mode, leaves the list empty, and then
                    ' no save condition is attached to the data output.
                    Dim SaveMultiROIDisplayWhen As New ConditionList(VelmeRel.Recipe.ConditionListType.All)
                    If mRecipeTool.Mode = RecipeTool.ModeValue.RecipeSetup Then
                        Select Case UserConfiguration.Singleton.RtaSettings.SaveFileSettings
                            Case 0
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyFailure))
                            Case 1
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyWarning))
                            Case 2
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyFailureOrWarning))
                            Case 3
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyFailure))
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyPass))
                            Case 4
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyPass))
                            Case 5
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyWarning))
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyPass))
                            Case 6
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyFailureOrWarning))
                                SaveMultiROIDisplayWhen.Add(New Condition(ConditionType.AnyPass))
                        End Select
                    End If

                    ' For this equipment list the data output is always a displacement file, with
                    ' save options taken from the user configuration. Other equipment chooses
                    ' between phase and displacement output by the saved file format, sets
                    ' amplitude saving to none, and adds a phase image output that is never saved.
                    Select Case AnalysisEngine.singleton.Equipment
                        Case AnalysisEngine.Equipment_t.Leia, AnalysisEngine.Equipment_t.Vader, AnalysisEngine.Equipment_t.DFP, _
                             AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2, AnalysisEngine.Equipment_t.Daffy
                            OCMROI = New OutputConfigAkxDisp
                            UserConfiguration.Singleton.ConfigureAKMSaveOptions(OCMROI.SaveOptions)
                            If SaveMultiROIDisplayWhen.Conditions.Count > 0 Then
                                OCMROI.SaveCondition.Add(SaveMultiROIDisplayWhen)
                            End If

                        Case Else
                            Select Case UserConfiguration.Singleton.ProfileOutputFileFormat
                                Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Phase
                                    OCMROAP = New OutputConfigAkxPhase
                                    OCMROAP.SaveOptions.SaveAmplitude = AKMSaveOptions.AmplitudeSaveOptions.None
                                    OCMROAP.EmbedResults = True
                                    If SaveMultiROIDisplayWhen.Conditions.Count > 0 Then
                                        OCMROAP.SaveCondition.Add(SaveMultiROIDisplayWhen)
                                    End If
                                Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Disp
                                    OCMROI = New OutputConfigAkxDisp
                                    OCMROI.SaveOptions.SaveAmplitude = AKMSaveOptions.AmplitudeSaveOptions.None
                                    If SaveMultiROIDisplayWhen.Conditions.Count > 0 Then
                                        OCMROI.SaveCondition.Add(SaveMultiROIDisplayWhen)
                                    End If
                            End Select
                            OCImage = New OutputConfigPhaseImage
                            OCImage.SaveCondition.Add(ConditionList.Never)

                    End Select


                    ' The brightness output applies below the top level too and is never saved.
                    GlobalRecipeOC = New OutputConfigSourceDataBrightness
                    GlobalRecipeOC.TopLevelOnly = False
                    GlobalRecipeOC.SaveCondition.Add(ConditionList.Never)
                    ' With part tracking enabled, the processor is redirected to the "Tracked
                    ' Parts" group, analysis is skipped, and the tracking form becomes the part
                    ' tracker. Each profile acquisition's tracked group then gets a search-area
                    ' output. One output instance is shared by all acquisitions.
                    If PartTrackingAvailable Then
                        If Globals.Singleton.PartTrackingForm.PartTrackingEnabled Then
                            Globals.Singleton.PartTrackingForm.UpdateSettings()
                            Globals.Singleton.PartTrackingForm.FunctionalityEnabled = False
                            Globals.Singleton.PreProfileTrack = True
                            RecipeProcessor.singleton.TrackedPartsGroup = "Tracked Parts"
                            RecipeProcessor.singleton.SaveResults = False
                            RecipeProcessor.singleton.SkipRecipeAnalysis = True
                            RecipeProcessor.singleton.PartTracker = Globals.Singleton.PartTrackingForm

                            'Only prefilter results are needed to locate tracked parts.
                            Select Case AnalysisEngine.singleton.Equipment
                                ' DFP2 is not in this list, so for DFP2 the search-area output
                                ' follows the saved file format instead of always being
                                ' displacement.
                                Case AnalysisEngine.Equipment_t.Leia, AnalysisEngine.Equipment_t.Vader, AnalysisEngine.Equipment_t.DFP, _
                                     AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.Daffy
                                    Dim OCDisp As OutputConfigAkxDisp = SearchAreaAkxDispOutput()
                                    For Each Acq As AnalysisRecipe In tmpRec.ProfileAcq
                                        Dim OCTrackedPartsGroup As AnalysisRecipeBase = Acq.GroupFromFullNameWithinRecipe("Tracked Parts")
                                        OCTrackedPartsGroup.LocalOutputConfig.Add(OCDisp)
                                    Next
                                Case Else
                                    Select Case UserConfiguration.Singleton.ProfileOutputFileFormat
                                        Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Phase
                                            ' The phase search-area output applies to the top
                                            ' level only and its partition path must end in
                                            ' "SearchArea". Saved files get the "_SearchArea"
                                            ' suffix.
                                            Dim OCPhase As New OutputConfigAkxPhase
                                            OCPhase.Name = "SearchArea"
                                            OCPhase.TopLevelOnly = True
                                            OCPhase.FilenameSuffix = "_SearchArea"
                                            OCPhase.TopLevelPartitionFullPathEnding = "SearchArea"
                                            For Each Acq As AnalysisRecipe In tmpRec.ProfileAcq
                                                Dim OCTrackedPartsGroup As AnalysisRecipeBase = Acq.GroupFromFullNameWithinRecipe("Tracked Parts")
                                                OCTrackedPartsGroup.LocalOutputConfig.Add(OCPhase)
                                            Next
                                        Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Disp
                                            Dim OCDisp As OutputConfigAkxDisp = SearchAreaAkxDispOutput()
                                            For Each Acq As AnalysisRecipe In tmpRec.ProfileAcq
                                                Dim OCTrackedPartsGroup As AnalysisRecipeBase = Acq.GroupFromFullNameWithinRecipe("Tracked Parts")
                                                OCTrackedPartsGroup.LocalOutputConfig.Add(OCDisp)
                                            Next
                                    End Select
                            End Select
                        End If
                    End If

                    ' A recipe report is added to the OnDemand node only in RecipeSetup mode, and
                    ' only when a summary or some report content is requested. Its filename suffix
                    ' keeps the TestId tag so the tag can be filled in later.
                    If mRecipeTool.Mode = RecipeTool.ModeValue.RecipeSetup Then
                        If UserConfiguration.Singleton.RtaSettings.ReportSummary Or UserConfiguration.Singleton.RtaSettings.ReportContent <> OutputConfigRecipeReport.ContentValue.None Then
                            ocReport = New OutputConfigRecipeReport
                            ocReport.GaugeName = Gauges.GaugeName.Coplanarity
                            ocReport.FilenameSuffix = "<TestId> Recipe Report"
                            ocReport.Summary = UserConfiguration.Singleton.RtaSettings.ReportSummary
                            ocReport.Content = UserConfiguration.Singleton.RtaSettings.ReportContent
                            tmpRec.OnDemand.LocalOutputConfig.Add(ocReport)
                        End If
                    End If
            End Select
            Dim ExposureMicroseconds As units.time = units.time.microsecond
            ' On the DFP, Yoda and DFP2 equipment, a visible alignment grid is hidden when either
            ' line count is above zero, and DFP2_RestoreAlignmentGrid records that this happened.
            ' The camera is then prepared for measurement in every case.
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2
                    If CInt(DriverMgr.singleton.drv_camera_trigger.global_properties(Drivers.ICameraTriggerDriver.PropertyName.VerticalLines).val) > 0 Or CInt(DriverMgr.singleton.drv_camera_trigger.global_properties(Drivers.ICameraTriggerDriver.PropertyName.HorizontalLines).val) > 0 Then
                        DFP2_RestoreAlignmentGrid = True
                        frmDFPCamera.AlignmentGridVisible(False, Me)
                    End If
                    frmDFPCamera.PrepareForMeasurement()
            End Select
            ' Results and counters from the previous run are cleared, and result saving is
            ' switched back on before the profile starts.
            myOutputProfile = Nothing

            If Not tsslFilesSaved Is Nothing Then tsslFilesSaved.Text = "Files Saved = 0"
            AcquisitionCounter = 0
            RecipeProcessor.singleton.SaveResults = True
            tsslOutputPath.Text = String.Empty
            tsslOutputPath.Tag = Nothing
            Dim SummaryHeader As String
            ' The run metadata from the dialog is stamped onto the working recipe.
            tmpRec.SetLotId(UserConfiguration.Singleton.Metadata.LotId)
            tmpRec.SetOperatorId(UserConfiguration.Singleton.Metadata.OperatorId)
            tmpRec.SetProductId(UserConfiguration.Singleton.Metadata.ProductId)
            tmpRec.SetSerialNumberId(UserConfiguration.Singleton.Metadata.SerialNumberId)
            tmpRec.SetTestId(UserConfiguration.Singleton.Metadata.TestId)

            ' In manual mode the header carries the local time as year.month.day, then T and
            ' hours, minutes and seconds without separators. The output configurations built above
            ' go on the OnDemand node, not on the profile acquisitions. Craig and Merlin get no
            ' changes here.
            If tsmiManualMode.Checked Then
                SummaryHeader = "Input Profile: Manual Profile " & Now.ToString("yyyy.MM.ddTHHmmss") & vbLf & "Test Id: " & UserConfiguration.Singleton.Metadata.TestId
                With tmpRec.OnDemand
                    Select Case AnalysisEngine.singleton.Equipment
                        Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                        Case Else
                            Select Case AnalysisEngine.singleton.Equipment
                                Case AnalysisEngine.Equipment_t.Leia, AnalysisEngine.Equipment_t.Vader, AnalysisEngine.Equipment_t.DFP, _
                                     AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2, AnalysisEngine.Equipment_t.Daffy
                                    ' For the DFP-type equipment the displacement filters are
                                    ' cleared and rebuilt from the current Z calibration before
                                    ' the outputs are attached.
                                    .LocalDisplacementFilters.Clear()
                                    frmDFPCamera.SetupDFPFilters(tmpRec.OnDemand, Globals.Singleton.DfpZcalibration)
                            End Select
                            ' The existing outputs are cleared, and the non-Nothing configurations
                            ' are attached in a fixed order: image, phase, displacement, surface
                            ' graph, brightness, then report.
                            .LocalOutputConfig.Clear()
                            If Not OCImage Is Nothing Then
                                .LocalOutputConfig.Add(OCImage)
                            End If
                            If Not OCMROAP Is Nothing Then
                                .LocalOutputConfig.Add(OCMROAP)
                            End If
                            If Not OCMROI Is Nothing Then
                                .LocalOutputConfig.Add(OCMROI)
                            End If
                            .LocalOutputConfig.Add(surfaceGraphOC)
                            .LocalOutputConfig.Add(GlobalRecipeOC)
                            If Not ocReport Is Nothing Then
                                .LocalOutputConfig.Add(ocReport)
                            End If
                    End Select

                    tsslErrorBand.Text = "Error Band: n/a"

                    ' Manual mode fills the processor's manual save fields. The automatic path
                    ' uses SaveFilename and SavePath instead.
                    RecipeProcessor.singleton.ManualSaveFilename = AutosaveSettings.FormatProfileRuntimeAndTemperatureMetadataTags(frmProfileSetup2.AutosaveSettings.FilenameTemplate)
                    RecipeProcessor.singleton.ManualSavePath = frmProfileSetup2.AutosaveSettings.OutputPathTemplate
                    ClearGraph()
                    ClearTable()
                    ' The graph is reset to automatic scaling on both axes. AxisChange
                    ' recalculates the scales before the control repaints.
                    myPane = ZedGraphControl1.GraphPane
                    myPane.XAxis.Scale.MinAuto = True
                    myPane.XAxis.Scale.MaxAuto = True
                    myPane.YAxis.Scale.MinAuto = True
                    myPane.YAxis.Scale.MaxAuto = True
                    ZedGraphControl1.AxisChange()
                    ZedGraphControl1.Invalidate()
                    ZedGraphControl1.Refresh()
                End With
            Else
                'only profile acq uses the surface graph output config.
                Select Case AnalysisEngine.singleton.Equipment
                    ' Each profile acquisition gets the same output instances, in the same order
                    ' as the manual path. DFP-type acquisitions also have their displacement
                    ' filters rebuilt first.
                    Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                        'intentionally empty.
                    Case Else
                        For Each acq As AnalysisRecipe In tmpRec.ProfileAcq
                            Select Case AnalysisEngine.singleton.Equipment
                                Case AnalysisEngine.Equipment_t.Leia, AnalysisEngine.Equipment_t.Vader, AnalysisEngine.Equipment_t.DFP, _
                                     AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2, AnalysisEngine.Equipment_t.Daffy
                                    acq.LocalDisplacementFilters.Clear()
                                    frmDFPCamera.SetupDFPFilters(acq, Globals.Singleton.DfpZcalibration)
                            End Select
                            acq.LocalOutputConfig.Clear()
                            If Not OCImage Is Nothing Then
                                acq.LocalOutputConfig.Add(OCImage)
                            End If
                            If Not OCMROAP Is Nothing Then
                                acq.LocalOutputConfig.Add(OCMROAP)
                            End If
                            If Not OCMROI Is Nothing Then
                                acq.LocalOutputConfig.Add(OCMROI)
                            End If
                            acq.LocalOutputConfig.Add(surfaceGraphOC)
                            acq.LocalOutputConfig.Add(GlobalRecipeOC)
                            If Not ocReport Is Nothing Then
                                acq.LocalOutputConfig.Add(ocReport)
                            End If
                        Next
                End Select

                RecipeProcessor.singleton.SaveFilename = AutosaveSettings.FormatProfileRuntimeAndTemperatureMetadataTags(frmProfileSetup2.AutosaveSettings.FilenameTemplate)
                RecipeProcessor.singleton.SavePath = frmProfileSetup2.AutosaveSettings.OutputPathTemplate

                ' Lower-and-return actions are added only when all three hold: the equipment
                ' supports it, the thermal source is SampleOnlyOvenOnline, and the user enabled
                ' lowering while heating. The profile is rebuilt with the configured lowering
                ' distance.
                If SupportsLowerWhileHeating(AnalysisEngine.singleton.Equipment) Then
                    If Globals.Singleton.ThermalSource = AnalysisEngine.ThermalSource_t.SampleOnlyOvenOnline Then
                        If UserConfiguration.Singleton.LowerSampleWhileHeating Then
                            tmpRec.UpdateProfile(AddLowerAndReturnActionsToProfileAcq(tmpRec.Profile, UserConfiguration.Singleton.LoweringDistance))
                        End If
                    End If
                End If

                ' Dual exposure stores both scaled exposures as one comma-separated string. For
                ' example, exposures of 10 and 20 with a scale factor of 1000 give "10000,20000".
                If Globals.Singleton.CameraControlWindow.DualExposureSupported AndAlso Globals.Singleton.CameraControlWindow.DualExposureEnabled Then
                    Dim Exp1 As Single = Globals.Singleton.CameraControlWindow.DualExposure_Exp1 * frmCameraControl.BrightnessParameter_ScaleFactor
                    Dim Exp2 As Single = Globals.Singleton.CameraControlWindow.DualExposure_Exp2 * frmCameraControl.BrightnessParameter_ScaleFactor
                    tmpRec.ExposureTime = Exp1.ToString & "," & Exp2.ToString
                Else
                    ' Craig and Merlin leave exposure untouched. The listed DFP-family equipment
                    ' turns dual phase off unless the internal license and averaging are both
                    ' active. Any other equipment, including Daffy here, copies the camera's
                    ' ShutterSpeed when the driver exposes it.
                    Select Case AnalysisEngine.singleton.Equipment
                        Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                        Case AnalysisEngine.Equipment_t.Leia, AnalysisEngine.Equipment_t.Vader, AnalysisEngine.Equipment_t.DFP, _
                             AnalysisEngine.Equipment_t.Yoda, AnalysisEngine.Equipment_t.DFP2
                            tmpRec.OnDemand.DualPhase = False
                            If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License Then
                                If Globals.Singleton.DualPhaseAveraging Then
                                    tmpRec.OnDemand.DualPhase = True
                                End If
                            End If
                        Case Else
                            If DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed") Then
                                tmpRec.ExposureTime = DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").val
                            End If
                    End Select
                End If

                ' These two profile settings come from the user configuration, so the saved files
                ' record the behavior that was sent to the driver.
                tmpRec.Profile.ThermocoupleResponseMode = UserConfiguration.Singleton.ThermocoupleResponseMode

                tmpRec.Profile.BlowerExhaustGateBehavior = UserConfiguration.Singleton.BlowerExhaustGateConfiguration

                ' The dialog's gauges replace the profile's gauges. Each one is added as a new
                ' ProfileGauge constructed from the dialog's gauge. If the dialog has no gauge
                ' list, the profile ends up with none.
                tmpRec.Profile.ProfileGauges.Clear()
                If frmProfileSetup2.ProfileGauges IsNot Nothing Then
                    For Each profileGauge As ProfileGauge In frmProfileSetup2.ProfileGauges
                        tmpRec.Profile.ProfileGauges.Add(New ProfileGauge(profileGauge))
                    Next
                End If

                ' The accepted frequency is kept in the form field so the next StartProfile offers
                ' it again.
                mProfileGaugesCalculationFrequency = frmProfileSetup2.ProfileGaugeCalculationFrequency
                tmpRec.Profile.GaugeCalculationFrequency = mProfileGaugesCalculationFrequency

                ' The processed profile is read only after tmpRec has been given to the processor,
                ' and it drives both the graph and the step table.
                RecipeProcessor.singleton.AkxRecipe = tmpRec

                myInputProfileSteps = RecipeProcessor.singleton.ProcessedProfile
                ' The header uses the profile file name without folder or extension. For example,
                ' a source file named ramp.abc gives "Input Profile: ramp". A profile with no
                ' source file is labelled "Unknown".
                If Not String.IsNullOrWhiteSpace(tmpRec.Profile.SourceFilename) Then
                    SummaryHeader = "Input Profile: " & System.IO.Path.GetFileNameWithoutExtension(tmpRec.Profile.SourceFilename)
                Else
                    SummaryHeader = "Input Profile: Unknown"
                End If
                SummaryHeader = SummaryHeader & vbLf & "Test Id: " & UserConfiguration.Singleton.Metadata.TestId
                LoadGraph(myInputProfileSteps, SummaryHeader)

                LoadTable(myInputProfileSteps)
                'do not use immediately afterload to be consistent with autosaved ipm/mfp settings.
                RecipeProcessor.singleton.SaveFilename = AutosaveSettings.FormatProfileRuntimeAndTemperatureMetadataTags(frmProfileSetup2.AutosaveSettings.FilenameTemplate)
                RecipeProcessor.singleton.SavePath = frmProfileSetup2.AutosaveSettings.OutputPathTemplate
                ' The error band label is disabled for NONE, and for MANUAL when the profile
                ' supplies the band. Otherwise it shows the user's band in °C. Other criteria
                ' leave the label as it was.
                Select Case UserConfiguration.Singleton.ControlCriteria
                    Case ThermalProfiler.ControlCriteria_t.NONE
                        tsslErrorBand.Enabled = False
                        tsslErrorBand.Text = "Error Band: n/a"
                    Case ThermalProfiler.ControlCriteria_t.MANUAL
                        If mAutomatedProfileActions.Contains(Utility.AutomatedActionValue.Setup_Error_Band) Then
                            tsslErrorBand.Enabled = False
                            tsslErrorBand.Text = "Error Band: PER PROFILE"
                        Else
                            tsslErrorBand.Enabled = True
                            tsslErrorBand.Text = "Error Band: " & UserConfiguration.Singleton.ErrorBand.val & " °C"
                        End If

                End Select
            End If

            ' Both the manual and the automatic paths end up with tmpRec as the processor's
            ' recipe. The manual path reaches this assignment for the first time here.
            RecipeProcessor.singleton.AkxRecipe = tmpRec
            ' With part tracking enabled, only an acquisition is started, and the method returns.
            ' The profiler is not started, and the ROI, timestamp, metadata and logging steps
            ' below do not run. If OkToStart fails, nothing is started.
            If PartTrackingAvailable Then
                If Globals.Singleton.PartTrackingForm.PartTrackingEnabled Then
                    If OkToStart() Then
                        RecipeProcessor.singleton.SkipRecipeAnalysis = True
                        AnalysisEngine.singleton.cmdAcquire()
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                End If
            End If

            ' The first OnDemand descendant whose exact type is ROI becomes the selected ROI. If
            ' none exists, mSelectedROI keeps its earlier value.
            Dim SelectedROI As ROI = CType((From ar As AnalysisRecipeBase In tmpRec.OnDemand.Descendants Where DirectCast(ar, Object).GetType Is GetType(VelmeRel.Recipe.ROI)).FirstOrDefault, VelmeRel.Recipe.ROI)
            If Not SelectedROI Is Nothing Then mSelectedROI = SelectedROI.FullNameWithinRecipe

            ' The timestamp tag is replaced in both save paths, ignoring case, with the local time
            ' written as year, month and day, then T and hours, minutes and seconds. The
            ' replacement contains only digits and T, so no regex substitution tokens can appear
            ' in it.
            Dim ProfileStartTimestamp As String = Now.ToString("yyyyMMddTHHmmss")
            RecipeProcessor.singleton.SavePath = Regex.Replace(RecipeProcessor.singleton.SavePath, "<ProfileStartTimestamp>", ProfileStartTimestamp, RegexOptions.IgnoreCase)
            RecipeProcessor.singleton.ManualSavePath = Regex.Replace(RecipeProcessor.singleton.ManualSavePath, "<ProfileStartTimestamp>", ProfileStartTimestamp, RegexOptions.IgnoreCase)

            'one last check before we start the profile
            If OkToStart() Then
                ' DFP2 gathers lens overrides for both camera and projector, plus the projector
                ' angle rounded to two decimals in degrees when a projector control exists. Other
                ' equipment uses the shadow moire camera overrides. The processor's global
                ' override is replaced only when at least one key was collected.
                Dim oOverrideStaticMetadata As New Dictionary(Of String, String)
                Select Case AnalysisEngine.singleton.Equipment
                    Case AnalysisEngine.Equipment_t.DFP2
                        CollectionHelpers.AddRange(oOverrideStaticMetadata, frmMain.LensControllerMetadataOverrides(frmMain.EquipmentLensController.DfpCamera))
                        CollectionHelpers.AddRange(oOverrideStaticMetadata, frmMain.LensControllerMetadataOverrides(frmMain.EquipmentLensController.DfpProjector))
                        If Not Globals.Singleton.DfpProjectorPositionControl Is Nothing Then
                            oOverrideStaticMetadata.Add(VelmeRel.Algorithms.AcquisitionInfo.PropertyName.DfpProjectorPositionAbsoluteAngle, New Single_w_unit(CSng(Globals.Singleton.DfpProjectorPositionControl.AbsoluteAngle.ToString("F2")), units.angle.degree).ToString)
                        End If
                    Case Else
                        CollectionHelpers.AddRange(oOverrideStaticMetadata, frmMain.LensControllerMetadataOverrides(frmMain.EquipmentLensController.ShadowMoireCamera))

                End Select
                If oOverrideStaticMetadata.Keys.Count > 0 Then
                    RecipeProcessor.singleton.MetadataOverrideGlobal = oOverrideStaticMetadata
                End If

                ' The tooltip describes the gate behavior saved in the user configuration. A value
                ' outside the four listed cases leaves the description empty.
                If frmProfileSetup2.BlowerExhaustGateConfigurationVisible Then
                    Dim behavior As String = String.Empty
                    Select Case UserConfiguration.Singleton.BlowerExhaustGateConfiguration
                        Case BlowerExhaustGateBehaviorValue.CloseOnlyWhenExhaustCommanded
                            behavior = "Open only when B/E running"
                        Case BlowerExhaustGateBehaviorValue.OpenAfterFirstExhaustCommand
                            behavior = "Leave open after first B/E command"
                        Case BlowerExhaustGateBehaviorValue.OpenAfterFirstExhaustCommandIfUnresponsiveTcIsAnAlarm
                            behavior = "Leave open in 'Cooling Mode'"
                        Case BlowerExhaustGateBehaviorValue.OpenImmediately
                            behavior = "Always open"
                    End Select
                    If mDataGridView.Columns.Contains("colExhaustGateStatus") Then
                        mDataGridView.Columns("colExhaustGateStatus").ToolTipText = "Exhaust Gate Status" & vbLf & "(" & behavior & ")"
                    End If
                End If

                'Table
                If tmpRec.Profile Is Nothing OrElse tmpRec.Profile.ProfileGauges Is Nothing OrElse tmpRec.Profile.ProfileGauges.Count = 0 Then
                    ' The gauge table panel and its menu item are shown only when the working
                    ' profile has at least one gauge. When shown, the table is loaded from those
                    ' gauges.
                    mSplcDataGridViews.Panel2Collapsed = True
                    tssShowProfileGaugesTableSeparator.Visible = False
                    tsmiShowProfileGaugesTable.Visible = False
                Else
                    mSplcDataGridViews.Panel2Collapsed = False
                    LoadGaugeTable(tmpRec.Profile.ProfileGauges)
                    tssShowProfileGaugesTableSeparator.Visible = True
                    tsmiShowProfileGaugesTable.Visible = True
                End If

                ' The log records the recipe and profile file names, using "n/a" when blank, and
                ' the final filename and path templates after timestamp substitution.
                Dim Recipefilename As String = "n/a"
                If Not String.IsNullOrWhiteSpace(tmpRec.SourceFilename) Then
                    Recipefilename = tmpRec.SourceFilename
                End If
                LogFile.info("ThermalProfiler - Start Profile", "Recipe Filename: " & Recipefilename)

                Dim ProfileFilename As String = "n/a"
                If tmpRec.Profile IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tmpRec.Profile.SourceFilename) Then
                    ProfileFilename = tmpRec.Profile.SourceFilename
                End If
                LogFile.info("ThermalProfiler - Start Profile", "Profile Filename: " & ProfileFilename)
                LogFile.info("ThermalProfiler - Start Profile", "Filename Template: " & RecipeProcessor.singleton.SaveFilename)
                LogFile.info("ThermalProfiler - Start Profile", "Output Path Template: " & RecipeProcessor.singleton.SavePath)

                ' Output format and metadata are logged for every equipment type except Craig and
                ' Merlin.
                Select Case AnalysisEngine.singleton.Equipment
                    Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                    Case Else
                        Select Case UserConfiguration.Singleton.ProfileOutputFileFormat
                            Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Phase
                                LogFile.info("ThermalProfiler - Start Profile", "Saving akx_phase files")
                            Case Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Disp
                                LogFile.info("ThermalProfiler - Start Profile", "Saving akx_disp files")
                        End Select

                        LogFile.info("ThermalProfiler - Start Profile", "Global Lot Id: " & UserConfiguration.Singleton.Metadata.LotId)
                        LogFile.info("ThermalProfiler - Start Profile", "Operator Id: " & UserConfiguration.Singleton.Metadata.OperatorId)
                        LogFile.info("ThermalProfiler - Start Profile", "Global Product Id: " & UserConfiguration.Singleton.Metadata.ProductId)
                        LogFile.info("ThermalProfiler - Start Profile", "Global SerialNumber Id: " & UserConfiguration.Singleton.Metadata.SerialNumberId)
                        LogFile.info("ThermalProfiler - Start Profile", "Test Id: " & UserConfiguration.Singleton.Metadata.TestId)
                End Select

                If UserConfiguration.Singleton.OperateClass4MotorsIndependently Then
                    LogFile.info("ThermalProfiler - Start Profile", "Animatics Class 4 motors configured to run independently.")
                End If

                ' Table column visibility is set before the profiler starts, so the first rows
                ' appear in the final layout.
                ConfigureTableColumnVisibility()

                ' Manual mode uses start_manual and switches the manual controls to their started
                ' state. Otherwise the loaded profile runs through start.
                If tsmiManualMode.Checked Then
                    ThermalProfiler.singleton.start_manual()
                    myManualProfileControls.SetState(ManualProfileControls.StartStopProfileValue.StartProfile)
                Else
                    ThermalProfiler.singleton.start()
                End If
            End If
        End If

    End Sub
End Class
