' Sets up the lens controllers for the DFP camera, the DFP projector and the Shadow Moire camera
' from a lens controller configuration, and loads saved presets and the last lens state into a
' configured controller. Each configure method picks the controller settings and validates them.
' It then builds either a single-device control or a paired Akro/Birger control, found by serial
' number and COM port, and stores it in Globals.Singleton. Almost every failure is logged,
' reported in a dialog over the splash form, and ends the application with End.
' LoadLensControllerPresets reads the controls back from Globals.Singleton, so the matching
' configure call must run first.
Imports VelmeRel.MotionSystems
Imports VelmeRel.MotionSystems.Mimelia
Imports VelmeRel.Processing
Imports VelmeRel.Utility
Imports VelmeRel.Utility.VB
Imports DesignTimeWizard
Imports VelmeRel
Imports VelmeRel.Algorithms
Imports VelmeRel.LensController
Imports VelmeRel.LensController.PresetManager
Imports Atalasoft.dotImage
Imports System.Management
Imports VelmeRel.Modbus
Imports Basler.Pylon
Imports VelmeRel.ReconstructSurface

Partial Public Class frmMain
    Inherits Form

#Region "Private Methods - Initialize lensControl"

    ''' <summary>
    ''' Builds the lens control for one DFP component, camera or projector, from the matching
    ''' controller entry in Configuration and stores it in Globals.Singleton. Each of these failures
    ''' logs the cause and ends the application: a missing entry, failed validation, a missing
    ''' device or a failed construction. CanCalculateFocus only affects the camera: when True the
    ''' focus indicator event is wired to CameraLensControl_CalculateFocusIndicatorValue, otherwise
    ''' focus calculation is switched off.
    ''' </summary>
    Private Sub ConfigureDfpLensController(Configuration As LensControllerConfiguration, DfpComponent As frmDFPCamera.DfpComponent, CanCalculateFocus As Boolean)
        ' The component name is part of the text, e.g. "There was an error initializing the DFP
        ' Camera lens controller", and this prefix leads every log entry and dialog below.
        Dim ErrorMessage As String = "There was an error initializing the DFP " & DfpComponent.ToString & " lens controller"
        Dim ComponentController As LensControllerProperties
        ' Only Camera and Projector are mapped; any other value leaves ComponentController
        ' Nothing, which the next check reports as missing settings.
        Select Case DfpComponent
            Case frmDFPCamera.DfpComponent.Camera
                ComponentController = Configuration.OwnerController(LensControllerProperties.LensLocation.CameraLens)
            Case frmDFPCamera.DfpComponent.Projector
                ComponentController = Configuration.OwnerController(LensControllerProperties.LensLocation.ProjectorLens)
        End Select

        If ComponentController Is Nothing Then
            Dim message As String
            ' With a source file lens.xml the log reads "The LensControllerConfiguration
            ' 'lens.xml' does not contain…"; with no file name, message stays Nothing and
            ' concatenates as empty text, so the quoted part is dropped.
            If Not String.IsNullOrWhiteSpace(Configuration.SourceFilename) Then
                message = "'" & System.IO.Path.GetFileName(Configuration.SourceFilename) & "' "
            End If
            LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                       "The LensControllerConfiguration " & message & "does not contain lens controller settings for the " & DfpComponent.ToString & ".")
            ' The dialog is owned by the splash form shown during startup; End then stops the
            ' application at once, so this method never returns on this path.
            MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        ' Validation runs before any device lookup, so a malformed entry is reported by itself
        ' rather than as a later connection failure.
        Try
            ComponentController.Validate()
        Catch ex As Exception
            LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
            MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' No second manufacturer means a single controller. Otherwise the lens is driven by a
        ' Velmerel and Birger pair and needs both devices.
        If ComponentController.Manufacturer2 Is Nothing Then

            Dim l As LensControl

            Try
                ' Single-device path: the LensControl call builds the control from the first
                ' manufacturer, its serial number and the Birger lens setting, and any exception
                ' it throws is fatal here.
                l = LensControl(DfpComponent.ToString, ComponentController.Manufacturer1.Value, ComponentController.SerialNumber1, ComponentController.BirgerLens)
            Catch ex As Exception
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                                "Surface Measurement will now close.",
                                "Surface Measurement Initialization Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            ' Camera and projector differ only in setup: the camera gets focus calculation or has
            ' it disabled, while the projector hides its focus value controls, since no focus
            ' handler is attached for it.
            Select Case DfpComponent
                Case frmDFPCamera.DfpComponent.Camera
                    If CanCalculateFocus Then
                        AddHandler l.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
                    Else
                        l.CalculateFocusEnabled = False
                    End If

                    ' LoadLensControllerPresets later finds the controls in these
                    ' Globals.Singleton fields, selected by EquipmentLensController.
                    Globals.Singleton.DfpCameraLensControl = l

                Case frmDFPCamera.DfpComponent.Projector

                    l.FocusValueControlsVisible = False
                    Globals.Singleton.DfpProjectorLensControl = l
            End Select

        Else
            Dim akroSN, BirgerSN As String

            ' Whichever serial belongs to the Velmerel manufacturer is used for the Akro device,
            ' and the other serial is used for the Birger device, whatever order the file lists
            ' them in.
            If ComponentController.Manufacturer1.Value = LensControllerProperties.SupportedManufacturer.Velmerel Then
                akroSN = ComponentController.SerialNumber1
                BirgerSN = ComponentController.SerialNumber2
            Else
                akroSN = ComponentController.SerialNumber2
                BirgerSN = ComponentController.SerialNumber1
            End If

            ' The Akro device is looked up among the currently connected devices by exact serial
            ' match; FirstOrDefault gives Nothing when none matches and the first device when a
            ' serial repeats.
            Dim DeviceInfo As AkroLensController.ConnectedAkroLensController =
                (From device In AkroLensController.ConnectedDevices
                Where device.SerialNumber = akroSN).FirstOrDefault

            If DeviceInfo Is Nothing Then
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                    "Could not find Velmerel Lens device SN '" & akroSN & "'.")
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' DeviceInfo cannot be Nothing here, because that case has already ended the
            ' application.
            Dim AkroComPort As String = DeviceInfo.ComPort

            ' The Birger device is looked up by serial across COM ports; an empty or whitespace
            ' result means no port reported that serial.
            Dim BirgerComPort As String = BirgerCanonEF232.ComPortWithSerialNumber(BirgerSN)

            If String.IsNullOrWhiteSpace(BirgerComPort) Then
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                    "Could not find Birger EF232 device SN '" & BirgerSN & "' on any COM port.")
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            Dim l As LensControl

            Try
                ' The paired control takes both COM ports, e.g. Akro on COM3 and Birger on COM5,
                ' and receives the component name first, as the single-device path does.
                l = New AkroBirgerLensControl(DfpComponent.ToString, AkroComPort, BirgerComPort)
            Catch ex As Exception
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                                "Surface Measurement will now close.",
                                "Surface Measurement Initialization Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            ' Same wiring as the single-device path, so both kinds of control end up configured
            ' the same way once stored.
            Select Case DfpComponent
                Case frmDFPCamera.DfpComponent.Camera
                    If CanCalculateFocus Then
                        AddHandler l.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
                    Else
                        l.CalculateFocusEnabled = False
                    End If
                    Globals.Singleton.DfpCameraLensControl = l
                Case frmDFPCamera.DfpComponent.Projector
                    l.FocusValueControlsVisible = False
                    Globals.Singleton.DfpProjectorLensControl = l
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Applies stored presets and the last lens state to a lens control that has already been
    ''' created. The control comes from Globals.Singleton, and an unset control throws. Presets come
    ''' from the configuration entry for the lens location. Each preset is checked against the
    ''' control, and invalid ones are dropped with one warning. The previous state is restored only
    ''' if it parses and passes the same check.
    ''' </summary>
    Private Sub LoadLensControllerPresets(LensController As EquipmentLensController)
        Dim lensControl As LensControl
        Select Case LensController
            Case EquipmentLensController.ShadowMoireCamera
                lensControl = Globals.Singleton.CameraLensControl
            Case EquipmentLensController.DfpCamera
                lensControl = Globals.Singleton.DfpCameraLensControl
            Case EquipmentLensController.DfpProjector
                lensControl = Globals.Singleton.DfpProjectorLensControl
            Case EquipmentLensController.LeftDicCamera
                lensControl = Globals.Singleton.DicLeftCameraLensControl
            Case EquipmentLensController.RightDicCamera
                lensControl = Globals.Singleton.DicRightCameraLensControl
            Case EquipmentLensController.FrontDicCamera
                lensControl = Globals.Singleton.DicFrontCameraLensControl
            Case EquipmentLensController.BackDicCamera
                lensControl = Globals.Singleton.DicBackCameraLensControl
        End Select
        If (lensControl Is Nothing) Then
            Throw New Exception("An unexpected error has occurred.")
        End If

        ' The comparison is on the exact type, not inheritance, so a subclass of a listed type or
        ' a plain LensControl is rejected with the type name in the message.
        If Not (lensControl.GetType = GetType(AkroBirgerLensControl) OrElse
           lensControl.GetType = GetType(AkroLensControl) OrElse
           lensControl.GetType = GetType(BirgerCanonEF232Control) OrElse
           lensControl.GetType = GetType(ComputarLensControl)) Then
            Throw New Exception("Unsupported LensController: " & lensControl.GetType.ToString)
        End If

        ' In order to load presets (`LensControl.Presets`), we need to
        ' know which camera's lens we are working with in order to
        ' get the correct LensControllerProperties object containing the
        ' presets in the configuration file.  We can do this simply by knowing
        ' which lens we are working with.
        Dim lensLocation As LensControllerProperties.LensLocation
        ' DfpCamera and ShadowMoireCamera both map to CameraLens, so both read their presets from
        ' the configuration's CameraLens entry.
        Select Case LensController
            Case EquipmentLensController.ShadowMoireCamera
                lensLocation = LensControllerProperties.LensLocation.CameraLens
            Case EquipmentLensController.DfpCamera
                lensLocation = LensControllerProperties.LensLocation.CameraLens
            Case EquipmentLensController.DfpProjector
                lensLocation = LensControllerProperties.LensLocation.ProjectorLens
            Case EquipmentLensController.LeftDicCamera
                lensLocation = LensControllerProperties.LensLocation.LeftDicCameraLens
            Case EquipmentLensController.RightDicCamera
                lensLocation = LensControllerProperties.LensLocation.RightDicCameraLens
            Case EquipmentLensController.FrontDicCamera
                lensLocation = LensControllerProperties.LensLocation.FrontDicCameraLens
            Case EquipmentLensController.BackDicCamera
                lensLocation = LensControllerProperties.LensLocation.BackDicCameraLens
        End Select
        Dim settings As LensControllerProperties = Globals.Singleton.LensControllerConfiguration.OwnerController(lensLocation)

        ' Read in the presets
        Dim exceptionThrown As Boolean
        Dim presets As List(Of VelmeRel.LensController.PresetManager.Preset)
        Dim validPresets As List(Of VelmeRel.LensController.PresetManager.Preset)
        ' When some preset descriptions are invalid, the exception still carries the valid ones;
        ' these become the fallback list and presets stays Nothing.
        Try
            presets = settings.Presets
        Catch ex As InvalidPresetDescriptionsException
            exceptionThrown = True
            validPresets = ex.ValidPresets
        End Try

        ' Load the previous settings
        Dim lensSetting As Preset
        ' An unreadable LastState leaves lensSetting Nothing; the exception is swallowed here and
        ' reported further down as a warning.
        Try
            lensSetting = New Preset(settings.LastState)
        Catch ex As Exception
        End Try

        ' Configure the presets in the lens controller
        If presets Is Nothing Then
            ' After this, presets holds either the full list or only the descriptions that parsed.
            presets = validPresets
        End If

        Dim issueFound As Boolean
        Dim result = New List(Of Preset)
        ' Each preset must pass the control's ValidatePresetValues; failures are skipped, e.g.
        ' five presets with one rejected leave four in the control and raise one warning.
        For Each preset As Preset In presets
            If Not lensControl.ValidatePresetValues(preset) Then
                issueFound = True
            Else
                ' New Preset(preset) puts a new object in the control's list rather than the
                ' configuration's own instance.
                result.Add(New Preset(preset))
            End If
        Next
        lensControl.Presets = result

        ' One warning covers both description parse failures and presets rejected by the control.
        If exceptionThrown Or issueFound Then
            MessageBox.Show(mySplash, "One or more '" & lensLocation.ToString & "' lens controller presets were discarded due to invalid definitions.",
                    "Surface Measurement Initialization Warning",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' Update the lens state
        If lensSetting Is Nothing Then
            ' Exit Sub leaves CurrentPreset untouched when no previous state could be read.
            MessageBox.Show(mySplash, "The previous '" & lensLocation.ToString & "' lens setting could not be restored.",
                    "Surface Measurement Initialization Warning",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The saved state goes through the same ValidatePresetValues check as the presets, so a
        ' state the control rejects is not applied.
        If Not lensControl.ValidatePresetValues(lensSetting) Then
            MessageBox.Show(mySplash, "The previous '" & lensLocation.ToString & "' lens setting could not be restored.",
                    "Surface Measurement Initialization Warning",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        lensControl.CurrentPreset = lensSetting

    End Sub

#End Region

#Region "Private Methods - CameraHandling"

    ''' <summary>
    ''' Returns String.Empty when exactly one connected camera has a FriendlyName equal to
    ''' CameraName, and otherwise a message for the user; an empty or null list or a blank name
    ''' throws. For example, two cameras both named "Left" give the "multiple cameras" message.
    ''' </summary>
    Private Function CheckForCamera(ConnectedCameras As List(Of ICameraInfo), CameraName As String) As String
        If ConnectedCameras Is Nothing OrElse ConnectedCameras.Count = 0 Then Throw New Exception("ConnectedCameras list cannot be null.")
        If String.IsNullOrWhiteSpace(CameraName) Then Throw New Exception("CameraName cannot be null.")

        Dim matches = From camera In ConnectedCameras
                      Where camera.FriendlyName = CameraName

        Dim numMatches As Integer = matches.Count

        If numMatches = 0 Then
            Return "There is no camera with name '" & CameraName & "' currently connected."
        ElseIf numMatches > 1 Then
            Return "There are multiple cameras with name '" & CameraName & "' currently connected."
        Else
            Return String.Empty

        End If
    End Function

#End Region

#Region "Private Methods - Initialize LensControl"

    ''' <summary>
    ''' Builds the Shadow Moire camera lens control and stores it as
    ''' Globals.Singleton.CameraLensControl. With no configuration, a LensControl built from the
    ''' name alone is used. The configuration's Definition must be NotDefined and its
    ''' LensController1 must be located at the camera lens; otherwise the application closes. Unlike
    ''' the DFP path, a failed single-device construction is reported without closing.
    ''' </summary>
    Private Sub ConfigureShadowMoireLensController(Configuration As LensControllerConfiguration, CanCalculateFocus As Boolean)

        Dim ErrorMessage As String = "There was an error initializing the camera lens controller"

        ' The default control still gets the focus wiring below, so focus behaviour matches a
        ' configured camera.
        If Configuration Is Nothing Then
            Dim l As New LensControl("Camera")
            Globals.Singleton.CameraLensControl = l

            If CanCalculateFocus Then
                AddHandler l.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
            Else
                l.CalculateFocusEnabled = False
            End If
            Exit Sub
        End If

        ' A Definition other than NotDefined marks a file made for a DFP or DIC setup; the log
        ' names the two CameraOrProjector values as DFP and every other value as DIC.
        If Not Configuration.Definition = LensControllerConfiguration.DefinitionValue.NotDefined Then
            Dim message As String

            If Not String.IsNullOrWhiteSpace(Configuration.SourceFilename) Then
                message = "The specified LensControllerConfigurationFile '" &
                    System.IO.Path.GetFileName(Configuration.SourceFilename) &
                    "' is not compatible with the Shadow Moire camera (file designed for "

                Select Case Configuration.Definition
                    Case LensControllerConfiguration.DefinitionValue.Left_Or_Front_Or_CameraOrProjector, LensControllerConfiguration.DefinitionValue.Right_Or_Back_Or_CameraOrProjector
                        message = message & "DFP " & Configuration.Definition.ToString
                    Case Else
                        message = message & "DIC " & Configuration.Definition.ToString
                End Select
            End If

            LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & message)
            MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        ' Only LensController1 is used here, unlike the DFP path, which picks its entry by
        ' location, so the location is checked separately below.
        Dim Settings As LensControllerProperties = Configuration.LensController1
        Try
            Settings.Validate()
        Catch ex As Exception
            LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
            MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' Settings that validate but sit at another location, such as ProjectorLens, are still
        ' rejected here.
        If Settings.Location <> LensControllerProperties.LensLocation.CameraLens Then
            Dim message As String

            If Not String.IsNullOrWhiteSpace(Configuration.SourceFilename) Then
                message = "'" & System.IO.Path.GetFileName(Configuration.SourceFilename) & "' "
            End If

            LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                       "The LensControllerConfiguration " & message & "does not contain lens controller settings for the camera.")
            MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        If Settings.Manufacturer2 Is Nothing Then

            Dim l As LensControl
            Try
                l = LensControl("Camera", Settings.Manufacturer1.Value, Settings.SerialNumber1, Settings.BirgerLens)
            Catch ex As Exception
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details.",
                                "Surface Measurement Initialization Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' This dialog has no closing notice, and execution continues with a control built
                ' from the name alone, which then gets the same focus wiring and is stored.
                l = New LensControl("Camera")
            End Try

            If CanCalculateFocus Then
                AddHandler l.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
            Else
                l.CalculateFocusEnabled = False
            End If

            Globals.Singleton.CameraLensControl = l
        Else
            Dim akroSN, BirgerSN As String

            ' Same serial assignment as the DFP pair path: the serial paired with the Akro
            ' manufacturer goes to the Akro device, the other to the Birger device.
            If Settings.Manufacturer1 = LensControllerProperties.SupportedManufacturer.Velmerel Then
                akroSN = Settings.SerialNumber1
                BirgerSN = Settings.SerialNumber2
            Else
                akroSN = Settings.SerialNumber2
                BirgerSN = Settings.SerialNumber1
            End If

            Dim DeviceInfo As AkroLensController.ConnectedAkroLensController =
                (From device In AkroLensController.ConnectedDevices
                Where device.SerialNumber = akroSN).FirstOrDefault

            If DeviceInfo Is Nothing Then
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                    "Could not find Velmerel Lens device SN '" & akroSN & "'.")
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            Dim AkroComPort As String = DeviceInfo.ComPort

            ' As in the DFP path, the Birger COM port is found from its serial, and an empty
            ' result ends the application.
            Dim BirgerComPort As String = BirgerCanonEF232.ComPortWithSerialNumber(BirgerSN)

            If String.IsNullOrWhiteSpace(BirgerComPort) Then
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf &
                    "Could not find Birger EF232 device SN '" & BirgerSN & "' on any COM port.")
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                            "Surface Measurement will now close.",
                            "Surface Measurement Initialization Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            Dim l As LensControl

            Try
                l = New AkroBirgerLensControl("Camera", AkroComPort, BirgerComPort)
            Catch ex As Exception
                LogFile.info("SurfaceMeasurement", ErrorMessage & ":" & vbLf & ex.Message)
                MessageBox.Show(mySplash, ErrorMessage & ":" & vbLf & "See log for details." & vbLf & vbLf &
                                "Surface Measurement will now close.",
                                "Surface Measurement Initialization Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            If CanCalculateFocus Then
                AddHandler l.CalculateFocusIndicatorValue, AddressOf CameraLensControl_CalculateFocusIndicatorValue
            Else
                l.CalculateFocusEnabled = False
            End If
            ' The paired control is stored in the same CameraLensControl field that
            ' LoadLensControllerPresets reads for ShadowMoireCamera.
            Globals.Singleton.CameraLensControl = l
        End If
    End Sub

#End Region

End Class
