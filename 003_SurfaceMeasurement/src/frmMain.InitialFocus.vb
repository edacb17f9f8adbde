' Runs the main form's one-time start-up when the form first gets focus, and handles several menu
' commands. The focus handler builds windows and menus for the current equipment. For the in-situ
' stress measurement equipment, real or simulated, it forces a lateral resolution into the global
' configuration and adds network, status and continue controls. It then either opens the external
' inspection camera with its stored light compensation or renders simulated frames. After that it
' opens the camera, part-tracking and height windows for the equipment, and for TTSM-JS it starts
' the scanning camera and PLC, ending the program if either cannot be used. Other handlers switch
' the scanning light as MDI children are activated, edit and save user options through a dialog,
' and add gratings whose serial numbers must be unique.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Engine.DriverFactory
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Graphing
Imports VelmeRel.License
Imports VelmeRel.Utility
Imports VelmeRel.Utility.units
Imports dotAnnotate.Annotation
Imports VelmeRel.Engine.Drivers.ICameraDriver
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports VelmeRel.MotionSystems
Imports Atalasoft.dotImage
Imports Atalasoft.Utils
Imports Atalasoft.Dss
Imports Atalasoft.Imaging

Partial Public Class frmMain : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Focus can arrive many times, but the InitialFocus flag limits the body to the first call, so
    ''' windows, menu items and handlers are created once. The steps run in a fixed order:
    ''' equipment-specific controls first, then camera and part-tracking windows, then the height
    ''' control window, then TTSM-JS hardware.
    ''' </summary>
    Private Sub frmMain_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Holds the matching light-compensation files found on disk. It is filled only on the real
        ' ISM path.
        Dim CameraPopupCheck As List(Of System.IO.FileInfo)
        ' The flag is set before any further work is done. A later focus event therefore skips
        ' everything, even if a step below throws part way through.
        If InitialFocus = False Then
            InitialFocus = True
            ' Detaches Engine_FAILURE from the event manager's FAILURE event once, on the first
            ' focus.
            RemoveHandler EventMgr.singleton.FAILURE, AddressOf Engine_FAILURE

            ' True for the real stress measurement equipment and also whenever SimulateISM is set.
            ' This lets the simulated path build the same ISM user interface without the hardware.
            If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT Or Globals.Singleton.SimulateISM Then
                ' force an in-plane digital height measurement resolution
                UserConfiguration.Singleton.LateralResolution = New frmLateralResolution.LateralResolution(New VelmeRel.Utility.SizeF_w_length(New SizeF(CSng(0.20477815#), CSng(0.20477815#)), VelmeRel.Utility.units.length.millimeter()))

                ' Copies the forced resolution into the global XRES, YRES and RES_UNIT properties.
                ' Other configuration consumers then see the same values that were just stored in
                ' UserConfiguration.
                ConfigMgr.singleton.global_properties("XRES").set(UserConfiguration.Singleton.LateralResolution.Value.val.Width)
                ConfigMgr.singleton.global_properties("YRES").set(UserConfiguration.Singleton.LateralResolution.Value.val.Height)
                ConfigMgr.singleton.global_properties("RES_UNIT").set(UserConfiguration.Singleton.LateralResolution.Value.unit.name)
                ' The network terminal is an MDI child. Its three events are wired to this form's
                ' handlers before any connection can be made.
                mNetworkTerminal = New frmRemoteNetworkConnection()
                mNetworkTerminal.MdiParent = Me
                AddHandler mNetworkTerminal.ImpendingClientConnection, AddressOf mNetworkTerminal_ImpendingClientConnection
                AddHandler mNetworkTerminal.DataReceived, AddressOf mNetworkTerminal_DataReceived
                AddHandler mNetworkTerminal.ConnectionStateChanged, AddressOf mNetworkTerminal_ConnectionStateChanged
                ' Places the terminal at the top-right of the client area, 4 pixels in from the
                ' right edge.
                mNetworkTerminal.Location = New Point(ClientRectangle.Right - mNetworkTerminal.Width - 4, 0)
                ' F2 opens the network terminal. The ISM settings item is added to the Window menu
                ' right after it.
                tsmiRemoteNetworkConnection = New ToolStripMenuItem("Remote Network Connection", Nothing, AddressOf tsmiRemoteNetworkConnection_Click)
                tsmiRemoteNetworkConnection.ShortcutKeys = Keys.F2
                Me.WindowToolStripMenuItem.DropDownItems.Add(tsmiRemoteNetworkConnection)
                tsmiIsmSettings = New ToolStripMenuItem("ISM Settings...", Nothing, AddressOf tsmiIsmSettings_Click)
                Me.WindowToolStripMenuItem.DropDownItems.Add(tsmiIsmSettings)

                ' The status label starts hidden with the text "Idle". It is added directly to the
                ' form's controls at a fixed position below the Continue button.
                lblInspectionStatus = New Label
                lblInspectionStatus.AutoSize = True
                lblInspectionStatus.Font = New Font(lblInspectionStatus.Font.FontFamily, 32)
                lblInspectionStatus.Visible = False
                lblInspectionStatus.Text = "Idle"
                lblInspectionStatus.Location = New Point(0, 400)
                Me.Controls.Add(lblInspectionStatus)


                ' The Continue button is created hidden with glow disabled. Its glow cycle time
                ' and grow style are set now, so only visibility and GlowEnabled need to change
                ' later.
                btnContinue = New VelmeRel.Controls.GlowingButton
                btnContinue.Location = New Point(0, 300)
                btnContinue.Visible = False
                btnContinue.Size = New Size(230, 75)
                btnContinue.Font = New Font(btnContinue.Font.FontFamily, 36)
                btnContinue.Text = "Continue"
                AddHandler btnContinue.Click, AddressOf btnContinue_Click

                btnContinue.glowCycleTime = 1500
                btnContinue.GlowEnabled = False
                btnContinue.GlowStyle = VelmeRel.Controls.GlowingButton.GlowStyleValue.grow
                Me.Controls.Add(btnContinue)


                ' Starts empty on both the real and simulated paths. Both paths therefore have a
                ' list to work with.
                IsmExternalInspectionIntensities = New List(Of Intensity16)

                ' Only the real equipment gets the machine status menu, the external camera and
                ' light compensation. When only SimulateISM is set, the Else branch builds
                ' simulated frames instead.
                If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT Then
                    tsmiIsmMachineStatus = New System.Windows.Forms.ToolStripMenuItem("Machine Status", Nothing, AddressOf tsmiIsmMachineStatus_Click)
                    Me.WindowToolStripMenuItem.DropDownItems.Add(tsmiIsmMachineStatus)

                    ' If the external camera is not connected, the error is logged and shown, and
                    ' End stops the whole application. Start-up never continues without this
                    ' camera on the real equipment.
                    Try
                        mExternalInspectionWindow = New frmIsmExternalCamera("acA4112-20um")
                    Catch exc As PylonCamera.CameraNotConnectedException
                        LogFile.info("SurfaceMeasurement", "ISM Initialization Failure - cannot connect to the external inspection camera 'acA4112-20um'.")
                        MessageBox.Show("Cannot connect to the external inspection camera." + ControlChars.Lf + "Surface Measurement will now close.", "ISM Initialization Failure", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    End Try
                    ' The exposure time comes from the current ISM settings. It is applied before
                    ' the window is attached to this MDI parent.
                    mExternalInspectionWindow.CameraExposureTime = Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureTime
                    mExternalInspectionWindow.MdiParent = Me

                    tsmiExternalInspectionCamera = New ToolStripMenuItem("External Inspection Camera", Nothing, AddressOf tsmiExternalInspectionCamera_Click)
                    tsmiExternalInspectionCamera.ShortcutKeys = Keys.F3
                    Me.WindowToolStripMenuItem.DropDownItems.Add(tsmiExternalInspectionCamera)

                    'read the light compensation from the AppData - assume that it was calibrated lastest and read again
                    Dim InfoAppData As New DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Examplesoft\Surface Measurement")
                    ' Looks in the common application data folder for files named
                    ' IsmExternalCameraLightCompensation*.akx_daq. The number of matches picks the
                    ' case below, and each case sets Re, the reason text used in the log.
                    CameraPopupCheck = InfoAppData.EnumerateFiles("IsmExternalCameraLightCompensation*.akx_daq").ToList()
                    Dim CameraPopupAkxDaq As akx_daq = Nothing
                    Dim Re As String
                    ' Exactly one file must be present. With zero files or more than one, nothing
                    ' is loaded and Re records which of the two happened.
                    Select Case CameraPopupCheck.Count
                        Case 0
                            Re = "file is missing."
                        Case 1
                            ' Re starts as "corrupt file". It keeps that value if the constructor
                            ' throws (the exception is swallowed and the object stays Nothing) or
                            ' if the file holds other than exactly one intensity entry.
                            Re = "corrupt file"
                            Try
                                CameraPopupAkxDaq = New akx_daq(CameraPopupCheck(0).FullName)
                            Catch ex As Exception
                            End Try
                            If Not CameraPopupAkxDaq Is Nothing AndAlso Not CameraPopupAkxDaq.intensity Is Nothing AndAlso CameraPopupAkxDaq.intensity.Count = 1 Then
                                ' The stored matrix must have the same size as the camera
                                ' resolution. Only then is the global compensation set and Re
                                ' cleared; otherwise Re becomes "size mismatch".
                                If CType(CameraPopupAkxDaq.intensity(0), Matrix16).size = mExternalInspectionWindow.CameraResolution Then
                                    Re = String.Empty
                                    Globals.Singleton.IsmExternalCameraLightCompensation = CameraPopupAkxDaq.intensity(0)
                                Else
                                    Re = "size mismatch"
                                End If
                            End If
                        Case Else
                            Re = "multiple files found."
                    End Select
                    ' Logs the reason only when no compensation is in place at this point. A value
                    ' already held in Globals from elsewhere suppresses the message.
                    If Globals.Singleton.IsmExternalCameraLightCompensation Is Nothing Then
                        LogFile.info("SurfaceMeasurement", "Failue loading ISM External Camera 'Light Compensation' data: " + Re)
                    End If

                Else
                    ' Simulation path: nine frames numbered 1 to 9, each 4096 by 3000. The flag is
                    ' flipped before each frame, so frames 1, 3, 5, 7 and 9 get true and frames 2,
                    ' 4, 6 and 8 get false.
                    SimulatedIsmExternalCameraFrames = New List(Of Intensity16)
                    Dim BlackTextOnWhiteBackground As Boolean = False
                    For Index As Integer = 1 To 9
                        BlackTextOnWhiteBackground = Not BlackTextOnWhiteBackground
                        SimulatedIsmExternalCameraFrames.Add(New Intensity16(SimulatedIsmExternalCameraFrame(New Size(4096, 3000), Index, BlackTextOnWhiteBackground)))
                    Next
                End If
            End If


            ' Picks the camera window type by equipment: the DIC window for the two Cheetah
            ' models, the DFP window for the DFP family, and the generic camera window for
            ' everything else.
            Select Case AnalysisEngine.singleton.Equipment

                Case AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000,
                    AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500

                    NewDICCameraWindow()
                    myDICCameraForm.Show()
                    ' The left and right zoom tools are fitted for the LeftRight or All groups,
                    ' and the front and back tools for FrontBack or All. With All, all four views
                    ' are fitted.
                    If DriverMgr.singleton.drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRight Or DriverMgr.singleton.drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All Then
                        myDICCameraForm.LeftZoomTool.FitToWindow = True
                        myDICCameraForm.RightZoomTool.FitToWindow = True
                    End If
                    If DriverMgr.singleton.drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.FrontBack Or DriverMgr.singleton.drv_camera().DICCameraGroup = ICameraDriver.DICCameraGroupEnum.All Then
                        myDICCameraForm.FrontZoomTool.FitToWindow = True
                        myDICCameraForm.BackZoomTool.FitToWindow = True
                    End If

                Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3100,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3200,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300,
                    AnalysisEngine.Equipment_t.EQUIPMENT_ANGLED_DFP

                    ' The DFP window is created, reset and fitted before it is shown. The
                    ' part-tracking window follows it.
                    NewDFPCameraWindow()
                    ResetCameraWindow(myDFPCameraForm)
                    myDFPCameraForm.ZoomTool.FitToWindow = True
                    myDFPCameraForm.Show()


                    ' create the window for the Part Tracking

                    NewPartTrackingWindow()
                    ' Processes pending window messages after the new windows are created and
                    ' before the projector is configured.
                    System.Windows.Forms.Application.DoEvents()


                    ' Sets up the projector for each DFP model. DUAL_DFP and ANGLED_DFP match
                    ' neither case, so they go straight to Update with no line-count or size
                    ' change.
                    Select Case AnalysisEngine.singleton.Equipment
                        Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP,
                             AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3100,
                             AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300

                            ' The alignment grid setting selects SetLineCount(1, 3) when the grid
                            ' is visible and SetLineCount(0, 0) when it is hidden.
                            If UserConfiguration.Singleton.AlignmentGridVisible Then
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetLineCount(1, 3)
                            Else
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetLineCount(0, 0)
                            End If

                            ' Among the single DFP models handled here, only DFP_3300 has its
                            ' pattern color set to red.
                            If (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300) Then
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetPatternColor(VelmeRel.DFP.DLPProjector.PatternColorEnum.TO_DRV_COLOR_RED)
                            End If

                        Case AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100,
                             AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200,
                             AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300

                            ' The outer Case allows only these three dual models, so the inner
                            ' Select always assigns Size before SetProjectionSize runs. The size
                            ' is set only when the grid is shown.
                            If UserConfiguration.Singleton.AlignmentGridVisible Then
                                Dim Size As System.Drawing.Size
                                Select Case AnalysisEngine.singleton.Equipment
                                    Case AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300
                                        Size = New System.Drawing.Size(2716, 1600)
                                    Case AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100
                                        Size = New System.Drawing.Size(1364, 876)
                                    Case AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200
                                        Size = New System.Drawing.Size(1332, 933)
                                End Select
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetProjectionSize(Size)
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetLineCount(1, 3)
                            Else
                                frmDFPCamera.ProjectorConfigurator.Singleton.SetLineCount(0, 0)
                            End If
                    End Select
                    ' Runs after the line-count, size and color calls, so the projector is updated
                    ' with every setting made above. Live view starts only after this.
                    frmDFPCamera.ProjectorConfigurator.Singleton.Update(Me)

                    frmDFPCamera.StartLiveView()

                Case Else

                    ' The fallback path is used for equipment without DIC or DFP windows,
                    ' including TTSM-JS and ISM.
                    NewCameraWindow()
                    ResetCameraWindow(myCameraForm)
                    myCameraForm.ZoomTool.FitToWindow = True
                    myCameraForm.Show()

                    NewPartTrackingWindow()

            End Select

            NewHeightControlWindow()
            ' Calls the Height menu handler directly, as if the user had chosen that menu item,
            ' right after the height window is created.
            HeightToolStripMenuItem_Click(Me, EventArgs.Empty)


            ' Scanning-camera set-up happens only on TTSM-JS, and only once the machine controls
            ' report that they are initialized.
            If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_TTSM_JS And Globals.Singleton.TtsmMachineControls.Initialized Then

                ' If the scanning camera is missing, this is only logged. Initialized then stays
                ' false, so the PLC and scanning set-up below are skipped and start-up continues.
                Try
                    Globals.Singleton.ScanningCamera.Init("acA4112-20um")
                Catch e0 As PylonCamera.CameraNotConnectedException
                    LogFile.info("SurfaceMeasurement", "TTSM-JS scanning camera not detected.")
                End Try

                If Globals.Singleton.ScanningCamera.Initialized Then

                    ' Any PLC start-up exception shuts down the camera that was already opened,
                    ' logs and shows the message, and then ends the application.
                    Try
                        Globals.Singleton.Ttsm_Plc.Init()
                    Catch e01 As Exception

                        Globals.Singleton.ScanningCamera.ShutDown()

                        LogFile.info("SurfaceMeasurement", "TTSM-JS initialization error:" & ControlChars.Lf & e01.Message)

                        MessageBox.Show(e01.Message + ControlChars.Lf + ControlChars.Lf + "Surface Measurement will now close.", "TTSM-JS Initialization Failure", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    End Try

                    If Globals.Singleton.Ttsm_Plc.Initialized Then

                        ' The code reader license is read from the part-tracking window. If that
                        ' window does not exist, or the license is absent, the Else branch shuts
                        ' down the PLC and camera and ends the program.
                        If Not Globals.Singleton.PartTrackingForm Is Nothing AndAlso Globals.Singleton.PartTrackingForm.PartTracker.CodeLicensePresent Then
                            Me.Controls.Add(Globals.Singleton.ScanningCamera.ScanningIndicator)

                            AddHandler Globals.Singleton.ScanningCamera.ScanGrabCaptured, AddressOf ScanningCamera_ScanGrabCaptured

                            ' The scanning camera's indicator is added to the form, its capture
                            ' event is wired, its exposure is set to 6000, and it becomes an MDI
                            ' child before its menu item is created.
                            Globals.Singleton.ScanningCamera.CameraExposureTime = 6000

                            Globals.Singleton.ScanningCamera.MdiParent = Me

                            tsmiScanningCamera = New ToolStripMenuItem("Scanning Camera", Nothing, AddressOf tsmiScanningCamera_Click)
                            tsmiScanningCamera.ShortcutKeys = Keys.F3
                            ' Inserts the Scanning Camera item at the metadata item's current
                            ' index. It therefore appears immediately before that item in the
                            ' Window menu.
                            Me.WindowToolStripMenuItem.DropDownItems.Insert(Me.WindowToolStripMenuItem.DropDownItems.IndexOf(tsmiMetadata), tsmiScanningCamera)

                            ' Creates the scan-failure folder under My Documents. CreateDirectory
                            ' does nothing when the folder already exists.
                            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\VendorCodeScanFailures")

                            ' Shares the recipe tool's regions with the scanning camera, but only
                            ' if a recipe tool has already been created.
                            If Not mRecipeTool Is Nothing Then
                                Globals.Singleton.ScanningCamera.Regions = mRecipeTool.Regions
                            End If
                        Else
                            LogFile.info("SurfaceMeasurement", "TTSM-JS initialization error: code reader license missing.")
                            MessageBox.Show("Code reader license missing." + ControlChars.Lf + "Surface Measurement will now close.", "TTSM-JS Initialization Failure", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Globals.Singleton.Ttsm_Plc.Shutdown()
                            Globals.Singleton.ScanningCamera.ShutDown()

                            End

                        End If

                    End If

                End If

            End If

            ' Runs only under a debugger. When fringe motion reports homed and no height control
            ' window exists, the window is created again.
            If System.Diagnostics.Debugger.IsAttached Then
                If DriverMgr.singleton.drv_fringe_motion.homed() And DriverMgr.singleton.drv_fringe_motion.homed() Then
                    If myHeightControl Is Nothing Then
                        NewHeightControlWindow()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Renders Index as large centered Arial text (size 1260) on a Size bitmap and converts it to
    ''' an Intensity16. When the flag is true, the bitmap is filled white and the text is drawn
    ''' black. When it is false, no fill is done and the text is drawn white on the bitmap's initial
    ''' pixels. The variable named BackGround holds the text color.
    ''' </summary>
    Private Function SimulatedIsmExternalCameraFrame(ByVal Size As Size, ByVal Index As Integer, ByVal BlackTextOnWhiteBackground As Boolean) As Intensity16
        Dim b As Bitmap = New Bitmap(Size.Width, Size.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim r As RectangleF = New RectangleF(0, 0, b.Width, b.Height)
        ' Anti-aliasing, high-quality interpolation and grid-fit text hinting give the digit
        ' smooth edges instead of hard pixel steps.
        Dim g As Drawing.Graphics = System.Drawing.Graphics.FromImage(b)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        ' Centering in both directions places the digit in the middle of the full rectangle r.
        sf.LineAlignment = StringAlignment.Center
        Dim BackGround As Color
        If BlackTextOnWhiteBackground Then
            Using WhiteBrush As New SolidBrush(Color.White)
                g.FillRectangle(WhiteBrush, r)
            End Using
            BackGround = Color.Black
        Else
            BackGround = Color.White
        End If
        Dim Size1 As Integer = 1260
        Using TextFont As New Font("Arial", Size1), TextBrush As New SolidBrush(BackGround)
            g.DrawString(Index.ToString, TextFont, TextBrush, r, sf)
        End Using
        g.Flush()
        g.Dispose()
        sf.Dispose()
        ' The Intensity16 is built from the bitmap before the bitmap is disposed, so the bitmap's
        ' pixels are read while it is still valid.
        SimulatedIsmExternalCameraFrame = New Intensity16(b)
        b.Dispose()
    End Function

    ''' <summary>
    ''' Lights the scanning light only while the scanning camera window is the active MDI child, and
    ''' turns it off when any other child is activated. Nothing is done until the scanning camera is
    ''' initialized.
    ''' </summary>
    Private Sub frmMain_MdiChildActivate(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim AtiveMdiChildLocal As Form = ActiveMdiChild
        If Globals.Singleton.ScanningCamera.Initialized Then
            Globals.Singleton.Ttsm_Plc.ScanningLight = AtiveMdiChildLocal Is Globals.Singleton.ScanningCamera
        End If
    End Sub

    ''' <summary>
    ''' Fills the options dialog from UserConfiguration, using a set of fields that depends on the
    ''' equipment. After any result other than Cancel it writes the fields back, updates the
    ''' matching global properties and saves. The field groups filled before the dialog match the
    ''' groups written back after it.
    ''' </summary>
    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click

        Dim f As New frmOptions

        f.CloseAllWindowsOnAcquire = UserConfiguration.Singleton.CloseAllWindowsOnAcquire

        ' Position units come from the grating units for TTSM-JS and the Cheetah models, and from
        ' the sample units for Thermoire or base-platform equipment. DFP_3200 and ANGLED_DFP are
        ' not in the DFP list, so they reach Case Else.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.EQUIPMENT_TTSM_JS,
                AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000,
                AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500
                f.PositionUnits = UserConfiguration.Singleton.GratingPositionUnits
            Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP,
                AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3100,
                AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP,
                AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100,
                AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300,
                AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200,
                AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300
            ' nothing

            Case Else
                ' Matching here uses the enum name starting with "thermoire" (case-insensitive) or
                ' the base platform. This differs from the later test, which checks Contains and
                ' the exact base equipment value.
                If AnalysisEngine.singleton.Equipment.ToString().ToLower().StartsWith("thermoire") Or AnalysisEngine.singleton.BasePlatform = AnalysisEngine.Equipment_t.EQUIPMENT_BASE Then
                    f.PositionUnits = UserConfiguration.Singleton.SamplePositionUnits
                End If

        End Select

        ' The Cheetah and animated equipment skip the recipe and graph options entirely.
        Select Case AnalysisEngine.singleton.Equipment 'To keep the background from flickering

            Case AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000, AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500, AnalysisEngine.Equipment_t.Animated_XY, AnalysisEngine.Equipment_t.Animated_Z

            Case Else
                ' A non-blank default recipe path that no longer exists on disk triggers a
                ' warning. The path is then cleared in UserConfiguration before the dialog opens,
                ' whatever the dialog result turns out to be.
                If String.IsNullOrWhiteSpace(UserConfiguration.Singleton.DefaultRecipeFile) _
                    = False AndAlso (System.IO.File.Exists(UserConfiguration.Singleton.DefaultRecipeFile) = False) Then

                    MessageBox.Show("Note that the previously assigned Default Recipe File" + ControlChars.Cr + ControlChars.Cr + UserConfiguration.Singleton.DefaultRecipeFile + ControlChars.Cr + ControlChars.Cr + "no longer exists.", _
                                  "Surface Measurement Options Warning", MessageBoxButtons.OK, _
                                  MessageBoxIcon.Warning)
                    UserConfiguration.Singleton.DefaultRecipeFile = System.String.Empty

                End If

                f.DefaultRecipeFile = UserConfiguration.Singleton.DefaultRecipeFile
                f.Include3DGraphTabInResultWindow = UserConfiguration.Singleton.Show3DGraph
                f.ShowGraphAxesInPixels = UserConfiguration.Singleton.ShowGraphAxesInPixels

        End Select

        ' Phase-step delay applies to any equipment whose enum name contains "thermoire", or to
        ' the exact base equipment. Camera exposures also need the internal license.
        If AnalysisEngine.singleton.Equipment.ToString().ToLower().Contains("thermoire") Or _
           AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_BASE Then

            f.DelayPerPhaseStep = UserConfiguration.Singleton.DelayPerPhaseStep

            If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License Then
                f.CameraExposures = UserConfiguration.Singleton.CameraExposures
            End If

        End If

        ' Any equipment whose enum name contains "dfp", including the dual and angled models, gets
        ' the saved-intensity-images option.
        If AnalysisEngine.singleton.Equipment.ToString().ToLower().Contains("dfp") Then
            f.DfpSavedIntensityImages = UserConfiguration.Singleton.DfpSavedIntensityImages
        End If


        Dim result As Windows.Forms.DialogResult = f.ShowDialog()

        ' Only Cancel discards the edits; every other dialog result commits them. The write-back
        ' below mirrors the equipment tests used when filling the dialog.
        If result <> Windows.Forms.DialogResult.Cancel Then
            UserConfiguration.Singleton.CloseAllWindowsOnAcquire = f.CloseAllWindowsOnAcquire

            ' push values into UserConfiguration
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.EQUIPMENT_TTSM_JS,
                    AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000,
                    AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500
                    UserConfiguration.Singleton.GratingPositionUnits = f.PositionUnits
                    ' The motion control's position unit is rebuilt from the saved unit's text.
                    ' Later positions are then shown in the newly chosen unit right away.
                    Globals.Singleton.MotionControl.PositionUnit = New VelmeRel.Utility.units.length(UserConfiguration.Singleton.GratingPositionUnits.ToString)
                Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3100,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3100,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DFP_3300,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3200,
                    AnalysisEngine.Equipment_t.EQUIPMENT_DUAL_DFP_3300
                ' nothing
                Case Else
                    If AnalysisEngine.singleton.Equipment.ToString().ToLower().StartsWith("thermoire") Or AnalysisEngine.singleton.BasePlatform = AnalysisEngine.Equipment_t.EQUIPMENT_BASE Then
                        UserConfiguration.Singleton.SamplePositionUnits = f.PositionUnits
                        Globals.Singleton.MotionControl.PositionUnit = New VelmeRel.Utility.units.length(UserConfiguration.Singleton.SamplePositionUnits.ToString)
                    End If
            End Select

            Select Case AnalysisEngine.singleton.Equipment 'To keep the background from flickering

                Case AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000, AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500, AnalysisEngine.Equipment_t.Animated_XY, AnalysisEngine.Equipment_t.Animated_Z

                Case Else

                    UserConfiguration.Singleton.DefaultRecipeFile = f.DefaultRecipeFile
                    UserConfiguration.Singleton.Show3DGraph = f.Include3DGraphTabInResultWindow
                    UserConfiguration.Singleton.ShowGraphAxesInPixels = f.ShowGraphAxesInPixels

            End Select


            If AnalysisEngine.singleton.Equipment.ToString().ToLower().Contains("thermoire") Or
                AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.EQUIPMENT_BASE Then

                UserConfiguration.Singleton.DelayPerPhaseStep = f.DelayPerPhaseStep

                ' The settle time is pushed into the global PHASE_STEP_SETTLE_TIME property as
                ' well as UserConfiguration, so both hold the new value.
                ConfigMgr.singleton.global_properties(ConfigMgr.PropertyName.PHASE_STEP_SETTLE_TIME).set(UserConfiguration.Singleton.DelayPerPhaseStep)

                If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License Then
                    UserConfiguration.Singleton.CameraExposures = f.CameraExposures
                    ConfigMgr.singleton.global_properties(ConfigMgr.PropertyName.CAMERA_EXPOSURES).set(UserConfiguration.Singleton.CameraExposures)
                End If

            End If

            If AnalysisEngine.singleton.Equipment.ToString().ToLower().Contains("dfp") Then

                UserConfiguration.Singleton.DfpSavedIntensityImages = f.DfpSavedIntensityImages

                ' verify that akx_displays get the new setup
                Dim _saveOptions As VelmeRel.Algorithms.AKMSaveOptions = New AKMSaveOptions()
                ' Builds one save-options object from the updated configuration. It is given to
                ' each open multi-ROI display, so displays already open use the new DFP save
                ' settings.
                UserConfiguration.Singleton.ConfigureAKMSaveOptions(_saveOptions)

                For Each ch1 As Form In MdiChildren()
                    ' This is an exact type check: subclasses of frmMultiROIDIsplay are not
                    ' updated.
                    If ch1.GetType() Is GetType(Velmerel.StudioControls.frmMultiROIDIsplay) Then
                        CType(ch1, Velmerel.StudioControls.frmMultiROIDIsplay).AkxDispSaveOptions = _saveOptions
                    End If
                Next
            End If

            ' Saves the configuration once, after every committed change above.
            UserConfiguration.Singleton.Save()

        End If

        f.Dispose()

    End Sub

    ''' <summary>
    ''' Shows the add-grating dialog modally. It returns the dialog's grating only when the result
    ''' is OK and Nothing for any other result, so callers can treat Nothing as cancellation.
    ''' </summary>
    Public Function LaunchAddGratingDialog() As VelmeRel.Algorithms.Grating
        Dim f As New frmAddGrating
        If Not Me.MdiParent Is Nothing Then
            f.MdiParent = Me.MdiParent
        End If
        f.Text = "Add Grating"
        Dim result As DialogResult = f.ShowDialog()
        If result = Windows.Forms.DialogResult.OK Then
            Return f.AddedGrating
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shows the dialog again while the entered serial number already exists in the collection. The
    ''' loop ends on cancel (Nothing) or on a unique serial number.
    ''' </summary>
    Private Sub AddGratingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddGratingToolStripMenuItem.Click
        Dim gr As VelmeRel.Algorithms.Grating = Nothing
        While True
            gr = LaunchAddGratingDialog()
            If gr Is Nothing Then
                Exit While
            Else
                ' IndexWithSerialNumber returns 0 or more when the serial number is already
                ' present. For example, entering an existing serial shows the error and opens the
                ' dialog again.
                If GratingCollection.Singleton.IndexWithSerialNumber(gr.SerialNumber) >= 0 Then
                    MessageBox.Show("A grating with Serial Number '" + gr.SerialNumber + "' already exists in the grating collection." + ControlChars.Cr + _
                                    "Each grating must have a unique serial number.", "Add Grating Error", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)

                Else
                    Exit While
                End If
            End If
        End While

        If gr Is Nothing = False Then

            ' Adds a new Grating built from the dialog's grating, then sorts the collection by
            ' frequency and saves it. The stored order is therefore by frequency, not by when each
            ' grating was added.
            GratingCollection.Singleton.Add(New VelmeRel.Algorithms.Grating(gr))
            GratingCollection.Singleton.Sort(GratingCollection.SortByValue.Frequency)
            GratingCollection.Singleton.Save()

        End If

    End Sub


End Class
