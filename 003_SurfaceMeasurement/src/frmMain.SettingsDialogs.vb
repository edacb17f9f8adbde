' Builds and registers the camera lens controllers at startup, finishes the single-axis home
' sequence, and runs the measurement, metadata and autosave settings dialogs of the main form.
' ConfigureDicLensController picks the configuration slot for a DIC camera location and passes its
' manufacturer and serial number to the LensControl factory, which opens the matching vendor
' control or throws a typed exception. The results go into Globals.Singleton, and the settings
' handlers read and write the trigger driver, the projector configurator and
' UserConfiguration.Singleton. The home-complete event arrives on a background thread and is
' marshalled to the GUI thread before any form state is touched.
Option Explicit On
Imports VelmeRel.Utility
Imports VelmeRel.Controls
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility.units
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports System.IO
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms
Imports VelmeRel.Processing
Imports VelmeRel.Utility.CS
Imports VelmeRel.Utility.CPP
Imports VelmeRel.AtalasoftSupport
Imports Atalasoft.dotImage.WinControls
Imports Atalasoft.dotImage
Imports VelmeRel.PortIO
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.Graphing.VB
Imports System.Threading
Imports VelmeRel.MotionSystems
Imports VelmeRel.License
Imports MouseKeyboardActivityMonitor
Imports System.ComponentModel
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.LensController
Imports VelmeRel.DFP

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "

#End Region 'Declarations

#Region "Lens Controller Initialization"

    ''' <summary>
    ''' Creates the lens control for one DIC camera location and stores it in the matching
    ''' Globals.Singleton property. A missing configuration slot or a failed Validate ends the
    ''' application after logging. A failed connection is only reported, and a plain LensControl
    ''' takes the real one's place so startup can go on. Only the Left, Right, Front and Back
    ''' locations are stored; any other value leaves every global unchanged.
    ''' </summary>
    Private Sub ConfigureDicLensController(Configuration As LensControllerConfiguration,
                                           CameraLocation As ICameraDriver.DICCameraLocationEnum,
                                           CanCalculateFocus As Boolean)
        'When null, it means that this is a test system without an actual DIC camera.
        If (Configuration Is Nothing) Then
            ' With no configuration, a plain LensControl is created and stored in
            ' CameraLensControl rather than in one of the location-specific DIC properties.
            Dim test_lens_control As LensControl = New LensControl($"{CameraLocation.ToString()} Camera")
            Globals.Singleton.CameraLensControl = test_lens_control

            ' The focus indicator handler is attached only when the caller allows focus
            ' calculation; otherwise the control's focus calculation is switched off.
            If CanCalculateFocus Then
                AddHandler test_lens_control.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
            Else
                test_lens_control.CalculateFocusEnabled = False
            End If

            Return
        End If

        'Find the appropriate LensControl Configuration.
        Dim failed_connect_message As String = $"There was an error initializing the DIC {CameraLocation.ToString()} camera lens controller"
        Dim lc_config As LensControllerProperties = Nothing

        ' Enum values of two different types are matched by their names, so a slot matches when
        ' its Location name equals the camera location's name. The slots are checked in order 1 to
        ' 4, and the first match wins.
        If Configuration.LensController1.Location.ToString() = CameraLocation.ToString() Then
            lc_config = Configuration.LensController1
        ElseIf Configuration.LensController2.Location.ToString() = CameraLocation.ToString() Then
            lc_config = Configuration.LensController2
        ElseIf Configuration.LensController3.Location.ToString() = CameraLocation.ToString() Then
            lc_config = Configuration.LensController3
        ElseIf Configuration.LensController4.Location.ToString() = CameraLocation.ToString() Then
            lc_config = Configuration.LensController4
        End If

        If (lc_config Is Nothing) Then

            Dim config_filename_str As String = Nothing
            ' The file name, quoted and followed by a space, is added to the log text only when
            ' the configuration says where it came from; otherwise the sentence simply leaves it
            ' out.
            If Not String.IsNullOrWhiteSpace(Configuration.SourceFilename) Then
                config_filename_str = $"'{Path.GetFileName(Configuration.SourceFilename)}' "
            End If

            LogFile.info("SurfaceMeasurement", $"{failed_connect_message}:{vbLf}The LensControllerConfiguration {config_filename_str}does not contain lens controller settings for the {CameraLocation.ToString()} DIC camera.")
            ' The splash screen owns the message box so it appears above the splash. The End
            ' statement that follows stops the whole process at once.
            MessageBox.Show(mySplash, $"{failed_connect_message}:{vbLf}See log for details.{vbLf}{vbLf}Surface Measurement will now close.", "Surface Measurement Initialization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        Try
            ' Validate signals bad settings by throwing, and such settings are as fatal as a
            ' missing slot.
            lc_config.Validate()
        Catch ex As Exception
            LogFile.info("SurfaceMeasurement", $"{failed_connect_message}:{vbLf}{ex.Message}")
            MessageBox.Show(mySplash, $"{failed_connect_message}:{vbLf}See log for details.{vbLf}{vbLf}Surface Measurement will now close.", "Surface Measurement Initialization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Dim lens_control As LensControl
        Try
            ' Calls this form's LensControl factory function, not the LensControl type's
            ' constructor. An empty BirgerLens setting skips the installed-lens check inside it.
            lens_control = LensControl($"{CameraLocation.ToString()} Camera",
                                        lc_config.Manufacturer1.Value,
                                        lc_config.SerialNumber1,
                                        lc_config.BirgerLens)
            ' The placeholder in the Catch keeps this button at its default visibility; only a
            ' connected controller has it hidden.
            lens_control.ConfigureFromFileButtonVisible = False
        Catch ex As Exception
            LogFile.info("SurfaceMeasurement", $"{failed_connect_message}:{vbLf}{ex.Message}")
            MessageBox.Show(mySplash, $"{failed_connect_message}:{vbLf}See log for details.", "Surface Measurement Initialization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' This message box lacks the "will now close" text because the process goes on with a
            ' control that has no hardware behind it.
            lens_control = New LensControl($"{CameraLocation.ToString()} Camera")
        End Try

        If CanCalculateFocus Then
            AddHandler lens_control.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
        Else
            lens_control.CalculateFocusEnabled = False
        End If

        ' Both real and placeholder controls reach this point, so every listed location ends up
        ' with a non-null control.
        Select Case CameraLocation
            Case ICameraDriver.DICCameraLocationEnum.Left
                Globals.Singleton.DicLeftCameraLensControl = lens_control
            Case ICameraDriver.DICCameraLocationEnum.Right
                Globals.Singleton.DicRightCameraLensControl = lens_control
            Case ICameraDriver.DICCameraLocationEnum.Front
                Globals.Singleton.DicFrontCameraLensControl = lens_control
            Case ICameraDriver.DICCameraLocationEnum.Back
                Globals.Singleton.DicBackCameraLensControl = lens_control
        End Select
    End Sub

    ''' <summary>
    ''' Opens the vendor-specific lens control for a serial number and returns it as the common
    ''' LensControl type. A device that cannot be found raises LensControllerNotFoundException, and
    ''' a failure while opening raises LensControllerConnectionException with the inner message and
    ''' stack trace. A manufacturer outside the three handled cases raises
    ''' UnsupportedLensControllerVendorException. Callers catch all of these alike.
    ''' </summary>
    Private Function LensControl(Description As String,
                                 Manufacturer As LensControllerProperties.SupportedManufacturer,
                                 SerialNumber As String,
                                 Optional BirgerLens As String = "") As LensControl
        If String.IsNullOrWhiteSpace(Description) Then Throw New Exception("Description cannot be null.")
        If String.IsNullOrWhiteSpace(Manufacturer) Then Throw New Exception("Manufacturer cannot be null.")
        If String.IsNullOrWhiteSpace(SerialNumber) Then Throw New Exception("SerialNumber cannot be null.")

        ' Shared prefix for connection-failure messages. The Birger branch overwrites it with a
        ' lens-mismatch message.
        Dim Msg As String = "There was an error initializing the " & Description & " lens controller"
        Dim InfoStr As String
        Select Case Manufacturer
            Case LensControllerProperties.SupportedManufacturer.Birger

                ' A Birger device is found by asking each COM port for its serial number. An empty
                ' result means no port reported that serial.
                Dim ComPortStr As String = BirgerCanonEF232.ComPortWithSerialNumber(SerialNumber)
                If String.IsNullOrWhiteSpace(ComPortStr) Then Throw New LensControllerNotFoundException($"Could not find Birger EF232 device SN '{SerialNumber}' on any COM port.")

                ' The manufacturer is logged as its integer value, not its name.
                InfoStr = $"Connecting to {Description} lens controller {CInt(Manufacturer)} SN {SerialNumber} on {ComPortStr}..."
                LogFile.info("SurfaceMeasurement", InfoStr)
                Dim NewLensControl As BirgerCanonEF232Control
                Try
                    NewLensControl = New BirgerCanonEF232Control(Description, ComPortStr)
                    LogFile.info("SurfaceMeasurement", InfoStr & "done")
                Catch ex As Exception
                    ' The original exception's message and stack trace are folded into the new
                    ' exception's text, so the log keeps them once the exception is rethrown.
                    Throw New LensControllerConnectionException($"{Msg} Birger EF232 SN {SerialNumber} on {ComPortStr}:" + vbLf +
                                                                ex.Message + vbLf + ex.StackTrace)
                End Try
                ' A Birger controller reports the lens that is fitted. When a lens is expected and
                ' the report differs, the connection is refused. The control has already been
                ' opened at that point and is not returned.
                If (Not String.IsNullOrWhiteSpace(BirgerLens)) AndAlso NewLensControl.LensDescription <> BirgerLens Then
                    Msg = $"The expected '{BirgerLens}' lens is not installed in the {Description} Birger lens controller SN {SerialNumber} on {ComPortStr}; the '{NewLensControl.LensDescription}' lens is installed"
                    LogFile.error("SurfaceMeasurement", Msg)
                    Throw New Exception(Msg)
                End If
                Return NewLensControl
            Case LensControllerProperties.SupportedManufacturer.Computar
                ' A Computar lens must show up in the list of connected devices with exactly this
                ' serial before a control is built. The control itself is then opened by serial.
                Dim device As ComputarLensControl.ConnectedComputarLens = ComputarLensControl.ConnectedDevices.Where(Function(dev_In) dev_In.Serial = SerialNumber).FirstOrDefault
                If device Is Nothing Then Throw New LensControllerNotFoundException($"Could not find Computar device SN '{SerialNumber}'.")
                InfoStr = $"Connecting to {Description} lens controller {CInt(Manufacturer)} SN {SerialNumber}..."
                LogFile.info("SurfaceMeasurement", InfoStr)

                Try
                    Return New ComputarLensControl(Description, SerialNumber)
                Catch ex As Exception
                    Throw New LensControllerConnectionException(Msg + $" Computar SN '{SerialNumber}' :" + vbLf +
                                                                ex.Message + vbLf + ex.StackTrace)
                End Try
            Case LensControllerProperties.SupportedManufacturer.Velmerel
                ' A Velmerel controller is found the same way, by exact serial match in the
                ' enumerated device list.
                Dim device As TelrovexLensController.ConnectedTelrovexLensController = TelrovexLensController.ConnectedDevices.Where(Function(dev_In) dev_In.Serial = SerialNumber).FirstOrDefault()
                If device Is Nothing Then Throw New LensControllerNotFoundException($"Could not find Velmerel Lens device SN '{SerialNumber}'.")
                InfoStr = $"Connecting to {Description} lens controller {CInt(Manufacturer)} SN {SerialNumber}..."
                LogFile.info("SurfaceMeasurement", InfoStr)
                Try
                    ' Velmerel controllers are opened on the COM port reported by the enumerated
                    ' device, not by serial number.
                    Return New TelrovexLensControl(Description, device.ComPort)
                Catch ex As Exception
                    Throw New LensControllerConnectionException(Msg + $" Velmerel SN '{SerialNumber}' :" + vbLf +
                                                                ex.Message + vbLf + ex.StackTrace)
                End Try
            Case Else
                ' Names the failing description and the manufacturer's integer value, since a
                ' value outside the handled cases may have no meaningful name.
                Throw New UnsupportedLensControllerVendorException($"Unsupported {Description}LensController Manufacturer: '{CInt(Manufacturer)}'")
        End Select
    End Function

#End Region

#Region "Single-Axis Home Completion"

    ''' <summary>
    ''' Invoke blocks the calling background thread until the handler has finished on the GUI
    ''' thread.
    ''' </summary>
    Private Sub SingleAxisMisumi_HomeSequenceComplete(sender As Object)
        'This event happens on a background thread; this routine causes a synchronous task to execute on the GUI thread.
        Me.Invoke(New SenderDelegate(AddressOf SingleAxisMisumi_HomeSequenceComplete_Handler), New Object() {sender})
    End Sub
    ''' <summary>
    ''' Runs once after homing. It clamps the saved start position to the axis range, moves there,
    ''' and closes the splash.
    ''' </summary>
    Private Sub SingleAxisMisumi_HomeSequenceComplete_Handler(sender As Object)
        ' The handler detaches itself right away, so a later home sequence does not repeat this
        ' startup step.
        RemoveHandler Globals.Singleton.SingleAxisMisumi.HomeSequenceComplete, AddressOf SingleAxisMisumi_HomeSequenceComplete

        ' The upper bound comes from a parameter read from the Misumi C1 controller and is taken
        ' to be in millimetres.
        Dim max_position As New Single_w_length(
            Globals.Singleton.SingleAxisMisumi.MisumiC1.Parameter(MisumiC1.ParameterNumberValue.SpeedLimit),
            length.millimeter)

        ' An out-of-range start position is replaced by the middle of the range. For example, with
        ' a limit of 300 mm, a saved value of -5 mm or 320 mm becomes 150 mm. Or, not OrElse, is
        ' used here, so both sides are always evaluated.
        If (UserConfiguration.Singleton.InitialPosition.val_as(length.millimeter) < 0 Or
            UserConfiguration.Singleton.InitialPosition > max_position) Then
            UserConfiguration.Singleton.InitialPosition = New Single_w_length(max_position.val_as(length.millimeter) / 2, length.millimeter)
        End If

        mySplash.Status = "Returning to initial position (" & UserConfiguration.Singleton.InitialPosition.val_as(length.millimeter).ToString("F2") & " mm)..."
        ' Motion is set to non-asynchronous before MoveTo is requested.
        Globals.Singleton.SingleAxisMisumi.AsynchronousMotion = False

        ' Both motion-system references are cleared and the global keyboard hook is disabled
        ' before the move is issued.
        myFringeMotionSystem = Nothing
        myPartMotionSystem = Nothing
        myGlobalKeyboardHook.Enabled = False

        Globals.Singleton.SingleAxisMisumi.MoveTo(UserConfiguration.Singleton.InitialPosition)

        ' The splash closes only after MoveTo returns, so its status text shows the target
        ' position during the move.
        CloseSplash()
    End Sub

#End Region

    ''' <summary>
    ''' Fills the DFP settings dialog from the camera trigger driver's global properties. On OK it
    ''' pushes every value to the projector configurator, restarts live view, and rescales camera
    ''' exposure if the brightness scale factor changed. Cancel changes nothing. The Using block
    ''' disposes the dialog either way.
    ''' </summary>
    Private Sub tsmiMeasurementSettings_Click(sender As Object, e As EventArgs)
        Using daf As New frmDfpSettings

        Dim ctd_driver As ICameraTriggerDriver = DriverMgr.singleton.drv_camera_trigger

        ' The driver stores the exposure time in microseconds, and the dialog shows it as a frame
        ' rate. For example, 8333 µs gives 1000000 / 8333 ≈ 120.0, and CInt rounds that to 120.
        daf.ProjectionFramerate = CInt(1000000 / ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val)
        ' Colour, shift direction, shape and unwrapping method are stored as strings and parsed
        ' back into the projector enums by name. A name that is not in the enum makes Enum.Parse
        ' throw.
        daf.ProjectionColor = [Enum].Parse(GetType(DLPProjector.PatternColorEnum), ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.PatternColor).val)

        daf.FringeShiftDirection = [Enum].Parse(GetType(DLPProjector.FringeShiftDirectionEnum), ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeShiftDirection).val)

        ' The unsuffixed property is set 0, and the suffixed ones are sets 1 to 4, matching the
        ' indexes passed to SetFringeSteps and SetFringePeriod below.
        daf.FringeSteps = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps).val
        daf.FringeSteps1 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps1).val
        daf.FringeSteps2 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps2).val
        daf.FringeSteps3 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps3).val
        daf.FringeSteps4 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps4).val

        daf.FringePeriod = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringePeriod).val
        daf.FringePeriod1 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringePeriod1).val
        daf.FringePeriod2 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringePeriod2).val
        daf.FringePeriod3 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringePeriod3).val
        daf.FringePeriod4 = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringePeriod4).val

        Dim fringeShapeString As String = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.FringeShape).val
        daf.FringeShape = [Enum].Parse(GetType(DLPProjector.FringeShapeEnum), fringeShapeString)

        Dim unwrapping_method_string As String = ctd_driver.global_properties(ICameraTriggerDriver.PropertyName.UnwrappingMethod).val
        daf.UnwrappingMethod = [Enum].Parse(GetType(DLPProjector.UnwrappingMethodEnum), unwrapping_method_string)

        daf.LiveViewImageFile = UserConfiguration.Singleton.DfpCustomLiveViewImageFilename

        ' Dual-phase averaging is read and written only with the internal license; otherwise the
        ' dialog keeps its own default and the global is never changed.
        If LicenseCheck.VelmeRel_Internal_License Then
            daf.DualPhaseAveraging = Globals.Singleton.DualPhaseAveraging
        End If

        If daf.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Pending window messages are handled before the projector is reconfigured.
            Application.DoEvents()

            If LicenseCheck.VelmeRel_Internal_License Then
                Globals.Singleton.DualPhaseAveraging = daf.DualPhaseAveraging

                ' The indicator label may not exist, so it is null-checked before it is shown or
                ' hidden.
                If lblDfpDualPhaseAveragingActive IsNot Nothing Then
                    lblDfpDualPhaseAveragingActive.Visible = Globals.Singleton.DualPhaseAveraging
                End If
            End If

            ' Both values are captured before the projector changes so that the brightness scale
            ' factor can be compared afterwards.
            Dim original_brightness_scale_factor As Single = frmCameraControl.BrightnessParameter_ScaleFactor
            Dim original_exposure As Single = Globals.Singleton.CameraControlWindow.Exposure

            ' The inverse of the earlier conversion: 120 frames per second gives 1000000 / 120 ≈
            ' 8333.3 µs.
            frmDFPCamera.ProjectorConfigurator.Singleton.SetExposureTime(New Single_w_time(1000000 / daf.ProjectionFramerate, time.microsecond))
            frmDFPCamera.ProjectorConfigurator.Singleton.SetPatternColor(daf.ProjectionColor)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeShiftDirection(daf.FringeShiftDirection)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(0, daf.FringeSteps)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(1, daf.FringeSteps1)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(2, daf.FringeSteps2)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(3, daf.FringeSteps3)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(4, daf.FringeSteps4)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringePeriod(0, daf.FringePeriod)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringePeriod(1, daf.FringePeriod1)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringePeriod(2, daf.FringePeriod2)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringePeriod(3, daf.FringePeriod3)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringePeriod(4, daf.FringePeriod4)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeShape(daf.FringeShape)
            frmDFPCamera.ProjectorConfigurator.Singleton.SetUnwrappingMethod(daf.UnwrappingMethod)

            UserConfiguration.Singleton.DfpCustomLiveViewImageFilename = daf.LiveViewImageFile
            ' The saved filename is kept even if the file is missing. Only an existing file is
            ' loaded into a bitmap; otherwise the custom live-view image is cleared with Nothing.
            If Not String.IsNullOrWhiteSpace(daf.LiveViewImageFile) AndAlso File.Exists(daf.LiveViewImageFile) Then
                frmDFPCamera.ProjectorConfigurator.Singleton.SetCustomLiveViewBitmap(CType(Bitmap.FromFile(daf.LiveViewImageFile), Bitmap))
            Else
                frmDFPCamera.ProjectorConfigurator.Singleton.SetCustomLiveViewBitmap(Nothing)
            End If

            ' The Set calls above only stage values, and Update applies them all with this form as
            ' the owner.
            frmDFPCamera.ProjectorConfigurator.Singleton.Update(Me)
            frmDFPCamera.StartLiveView()

            'Sometimes it takes a while for the whole GUI to re-enable:
            While Not Enabled
                ' Polls every 10 ms and handles messages, so the GUI keeps responding while
                ' waiting for the form to become enabled again.
                Thread.Sleep(10)
                Application.DoEvents()
            End While

            'If maximum exposure saturated with the new pattern color:
            Dim new_brightness_scale_factor As Single = frmCameraControl.BrightnessParameter_ScaleFactor
            ' When the new pattern changes the brightness scale, exposure is scaled inversely to
            ' keep image brightness similar. For example, a factor going from 2 to 1 with exposure
            ' 30 gives 30 × 2 / 1 = 60. Exposure 80 would give 160, which is capped at 100.
            If (new_brightness_scale_factor <> original_brightness_scale_factor) Then
                Dim new_exposure As Single = original_exposure * (original_brightness_scale_factor / new_brightness_scale_factor)
                If new_exposure > 100 Then new_exposure = 100
                Globals.Singleton.CameraControlWindow.Exposure = new_exposure
            End If
        End If
        End Using
    End Sub

    ''' <summary>
    ''' Menu handler; the toggle logic lives in ShowMetadataWindow.
    ''' </summary>
    Private Sub tsmiMetadata_Click(sender As Object, e As EventArgs)
        ShowMetadataWindow()
    End Sub

    ''' <summary>
    ''' Three-way toggle: a hidden window is shown, the window that is the active MDI child is
    ''' hidden, and a visible window that is not active is brought to the front.
    ''' </summary>
    Private Sub ShowMetadataWindow()
        If mfrmMetadata.Visible = False Then
            mfrmMetadata.Show()
        ElseIf ActiveMdiChild Is mfrmMetadata Then
            mfrmMetadata.Hide()
        Else
            mfrmMetadata.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Builds the autosave dialog in Standard, DFP or DIC mode according to the equipment type and
    ''' loads it from UserConfiguration. On OK it writes the choices back. The dialog is disposed on
    ''' each of the three exit paths.
    ''' </summary>
    Private Sub tsmiAutosaveSettings_Click(sender As Object, e As EventArgs)

        'Create the AutosaveSettingsControl UI:
        Dim settings_dialog As New AutosaveSettingsDialog

        ' Every DFP variant, including MiniDFP, uses DFP mode, and the two DIC variants use DIC
        ' mode. Any other equipment keeps the dialog's Standard default.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.FormetDfp,
                    AnalysisEngine.Equipment_t.InStudioDfp,
                    AnalysisEngine.Equipment_t.FormetDfpMobile25cmDark,
                    AnalysisEngine.Equipment_t.FormetDfpMobile25cmLight,
                    AnalysisEngine.Equipment_t.FormetDfpMobile25cmRTA,
                    AnalysisEngine.Equipment_t.FormetDfpMobile50cmDark,
                    AnalysisEngine.Equipment_t.FormetDfpMobile50cmLight,
                    AnalysisEngine.Equipment_t.FormetDfpMobile50cmRTA,
                    AnalysisEngine.Equipment_t.MiniDFP
                settings_dialog.AutosaveSettings.Configure(AutosaveSettings.ModeValue.DFP)
            Case AnalysisEngine.Equipment_t.FormetDicLR,
                    AnalysisEngine.Equipment_t.FormetDicTB
                settings_dialog.AutosaveSettings.Configure(AutosaveSettings.ModeValue.DIC)
            Case Else
                'Standard mode is the default setting.
        End Select

        ' The data file type is only offered in Standard mode, so it is loaded here and saved
        ' later only in that mode.
        If settings_dialog.AutosaveSettings.Mode = AutosaveSettings.ModeValue.Standard Then
            settings_dialog.AutosaveSettings.DataFileSelector.DataFile = UserConfiguration.Singleton.OnDemandAutosaveFiletype
        End If

        settings_dialog.AutosaveEnabled = UserConfiguration.Singleton.OnDemandAutosaveEnabled
        settings_dialog.AutosaveSettings.Metadata = UserConfiguration.Singleton.Metadata
        ' Recent templates are imported only when there are any, so the dialog keeps its own
        ' defaults when the lists are empty.
        If (UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Count > 0) Then
            settings_dialog.AutosaveSettings.ImportCustomFilenameTemplates(UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate)
        End If
        If (UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Count > 0) Then
            settings_dialog.AutosaveSettings.ImportCustomOutputPathTemplates(UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate)
        End If
        settings_dialog.AutosaveSettings.GaugeResultsTableCheckboxVisible = True
        settings_dialog.AutosaveSettings.GaugeResultsTable = UserConfiguration.Singleton.OnDemandAutosaveGaugeResultsTable
        ' A new selector is built from the saved image-file choices; the mode switch below then
        ' adjusts it.
        Dim exportfilesel = New Velmerel.StudioControls.frmMultiROIDisplay.SaveAllDialog.ImageFileSelector(UserConfiguration.Singleton.ImageFilesToSave)

        With settings_dialog.AutosaveSettings
            Select Case .Mode
                Case AutosaveSettings.ModeValue.Standard
                    exportfilesel.Enabled = True
                ' In DFP mode image saving stays enabled but phase output is not supported.
                Case AutosaveSettings.ModeValue.DFP
                    exportfilesel.Enabled = True
                    exportfilesel.PhaseSupported = False
                ' In DIC mode every image and layout export is turned off and the selector is
                ' disabled, so no image file can be chosen.
                Case AutosaveSettings.ModeValue.DIC
                    exportfilesel.DiagonalsImage = False
                    exportfilesel.HorizontalCenterlineImage = False
                    exportfilesel.ColorContourImage = False
                    exportfilesel.LeftRightEdgesImage = False
                    exportfilesel.TopBottomEdgesImage = False
                    exportfilesel.VerticalCenterlineImage = False
                    exportfilesel.SurfaceImage = False
                    exportfilesel.DisplacementImage = False
                    exportfilesel.PhaseImage = False
                    exportfilesel.[_3dGraphImage] = False
                    exportfilesel.RoiLayout = False
                    exportfilesel.PhaseLayout = False
                    exportfilesel.DispLayout = False
                    exportfilesel.Enabled = False
            End Select
            settings_dialog.AutosaveSettings.ImageFilesToSave = exportfilesel
        End With

        ' RTA settings are loaded only while the RTA menu item exists and is checked; the same
        ' check decides whether they are saved back.
        If (tsmiRTAmode IsNot Nothing) AndAlso (tsmiRTAmode.Checked) Then
            settings_dialog.AutosaveSettings.RtaSettings = New VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings(UserConfiguration.Singleton.RtaSettings)
        End If

        settings_dialog.AutosaveSettings.TestIdVisible = False
        ' The dialog checks its templates against the on-demand analysis recipe of the current
        ' recipe tool.
        settings_dialog.AutosaveSettings.AnalysisRecipeForValidation = mRecipeTool.Recipe.OnDemand

        If settings_dialog.ShowDialog <> DialogResult.OK Then
            settings_dialog.Dispose()
            Return
        End If

        'OK clicked; save the configuration settings:
        UserConfiguration.Singleton.OnDemandAutosaveEnabled =
            settings_dialog.AutosaveEnabled
        ' Turning autosave off saves only the enabled flag. All other changes in the dialog are
        ' discarded.
        If Not UserConfiguration.Singleton.OnDemandAutosaveEnabled Then
            settings_dialog.Dispose()
            Return
        End If

        If settings_dialog.AutosaveSettings.Mode = AutosaveSettings.ModeValue.Standard Then
            UserConfiguration.Singleton.OnDemandAutosaveFiletype =
                settings_dialog.AutosaveSettings.DataFileSelector.DataFile
        End If

        ' The dialog's metadata is copied into a new Metadata object before storing, and the
        ' metadata window is then pointed at the stored copy.
        UserConfiguration.Singleton.Metadata = New Velmerel.StudioControls.Metadata(settings_dialog.AutosaveSettings.Metadata)

        mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
        ' Loops over every user metadata property, using each enum value as the integer index into
        ' the recent ID lists.
        For Each recent_metadata As Int32 In [Enum].GetValues(GetType(AcquisitionInfo.UserMetadataProperty))
            mfrmMetadata.MetadataSettings.ImportIds(recent_metadata, UserConfiguration.Singleton.RecentIdList(recent_metadata))
        Next

        Dim index As Int32
        Dim filenameTemplate As String = settings_dialog.AutosaveSettings.FilenameTemplate
        ' Keeps a most-recent-first list without duplicates. With [A, B, C], choosing B gives [B,
        ' A, C], and a new template D gives [D, A, B, C]. The list is not trimmed here.
        index = UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.FindIndex(Function(val As String) val = filenameTemplate)
        If index > -1 Then
            UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.RemoveAt(index)
        End If
        UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Insert(0, filenameTemplate)

        Dim outputPathTemplate As String = settings_dialog.AutosaveSettings.OutputPathTemplate
        ' The same most-recent-first update is applied to the output path templates.
        index = UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.FindIndex(Function(val As String) val = outputPathTemplate)
        If index > -1 Then
            UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.RemoveAt(index)
        End If
        UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate.Insert(0, outputPathTemplate)

        UserConfiguration.Singleton.OnDemandAutosaveGaugeResultsTable =
            settings_dialog.AutosaveSettings.GaugeResultsTable
        ' The image-file selection is stored as a new selector built from the dialog's, in the
        ' same way as the metadata.
        UserConfiguration.Singleton.ImageFilesToSave = New Velmerel.StudioControls.frmMultiROIDisplay.SaveAllDialog.ImageFileSelector(settings_dialog.AutosaveSettings.ImageFilesToSave)
        If (tsmiRTAmode IsNot Nothing) AndAlso (tsmiRTAmode.Checked) Then
            UserConfiguration.Singleton.RtaSettings = New VelmeRel.AtalasoftSupport.RecipeTool.RtaSettings(settings_dialog.AutosaveSettings.RtaSettings)
        End If

        ' Disposal on the success path; the two early returns above dispose the dialog themselves.
        settings_dialog.Dispose()
    End Sub


End Class
