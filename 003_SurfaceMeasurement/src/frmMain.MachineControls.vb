' Builds and wires up the machine-control child windows of the main MDI form, then reacts to the
' hardware events they raise. NewPartTrackingWindow and NewHeightControlWindow choose labels,
' units, control sources and extra panels from the equipment type reported by AnalysisEngine. They
' store the tracking and motion objects in Globals.Singleton and subscribe this form's handlers to
' their events. Those handlers keep the tool window sized as its panels change, and disable the
' main form with a centred progress label while an automatic or loader move runs, until the
' matching end event re-enables it. Button and engine-warning events are passed through Me.Invoke,
' so their handlers run on the form's thread before touching any control.
Imports System.Math
Imports VelmeRel
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility
Imports VelmeRel.PartTracking
Imports VelmeRel.Engine

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the part-tracking form and, only if construction succeeds, sets it up as a
    ''' hide-on-close MDI child at the top-left corner. Any construction failure logs the reason and
    ''' returns with Globals.Singleton.PartTrackingForm set to Nothing, so that field is Nothing
    ''' whenever tracking could not be created.
    ''' </summary>
    Private Sub NewPartTrackingWindow()
        Try
            Globals.Singleton.PartTrackingForm = New frmPartTracker(Me.myCameraResolution)
        Catch ex As MILNotInstalledException
            Globals.Singleton.PartTrackingForm = Nothing
            LogFile.info("SurfaceMeasurement", "Part Tracking not available: Matrox Runtime library is missing")
            Exit Sub
        Catch ex As UnsupportedMILVersionException
            Globals.Singleton.PartTrackingForm = Nothing
            LogFile.info("SurfaceMeasurement", "Part Tracking not available: Unsupported MIL Version (v" & ex.InstalledVersion & " installed, expecting v" & ex.ExpectedVersion & ")")
            Exit Sub
        Catch ex As MatroxModelFinderLicenseNotPresentException
            Globals.Singleton.PartTrackingForm = Nothing
            LogFile.info("SurfaceMeasurement", "Part Tracking not available: Matrox USB dongle missing")
            Exit Sub
        Catch ex As Exception
            Globals.Singleton.PartTrackingForm = Nothing
            LogFile.info("SurfaceMeasurement", "Part Tracking not available: " & ex.Message)
            Exit Sub
        End Try

        ' This point is reached only after a successful construction, so the shared field is not
        ' Nothing from here on.
        Globals.Singleton.PartTrackingForm.HideOnClose = True
        Globals.Singleton.PartTrackingForm.EnabledOptionVisible = True
        Globals.Singleton.PartTrackingForm.RetainAcquiredTargetImagesOptionVisible = True
        Globals.Singleton.PartTrackingForm.MdiParent = Me
        Globals.Singleton.PartTrackingForm.Location = New Point(0, 0)

        ' Event registration depends on which camera form exists. With the main camera form, the
        ' enable option is hidden for the ISM_TTSM equipment or when ISM is simulated. Otherwise
        ' the camera form registers for tracking events only while the scanning camera is not
        ' initialized. The DFP camera form always registers.
        If Me.myCameraForm IsNot Nothing Then
            If (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.ISM_TTSM) Or (Globals.Singleton.SimulateISM = True) Then
                Globals.Singleton.PartTrackingForm.EnabledOptionVisible = False
            ElseIf Globals.Singleton.ScanningCamera.Initialized = False Then
                Me.myCameraForm.RegisterPartTrackingEvents()
            End If
        ElseIf Me.myDFPCameraForm IsNot Nothing Then
            Me.myDFPCameraForm.RegisterPartTrackingEvents()
        End If

        ' The Part Tracking entry, opened with F9, is added to the Window menu only when no
        ' scanning camera is initialized. Otherwise the form exists but has no menu entry, and
        ' tsmiPartTracking keeps its previous value.
        If Globals.Singleton.ScanningCamera.Initialized = False Then
            Me.tsmiPartTracking = New ToolStripMenuItem("Part Tracking", Nothing, AddressOf Me.tsmiPartTracking_Click)
            Me.tsmiPartTracking.ShortcutKeys = Keys.F9
            Me.WindowToolStripMenuItem.DropDownItems.Add(Me.tsmiPartTracking)
        End If
    End Sub

    ''' <summary>
    ''' Builds the motion tool window. Labels and control source are chosen from the equipment, and
    ''' a new MotionControl replaces Globals.Singleton.MotionControl. Its events are then hooked and
    ''' its position unit set. Equipment-specific panels are stacked beneath the motion panel, and
    ''' the window's client height grows to fit them.
    ''' </summary>
    Private Sub NewHeightControlWindow()
        Dim nfarmotion As String
        Dim nnearmotion As String
        Dim nmotioncontrolname As String
        Dim necp_mode As Boolean
        Dim ncontrolsource As MotionControl.ControlSourceValue

        ' The first two tests read BasePlatform and the third reads Equipment. The same three-part
        ' test appears again below to pick the control source, so both copies must change
        ' together. Only this branch sets necp_mode; every other branch leaves it at its default
        ' of False.
        If (AnalysisEngine.singleton().BasePlatform.ToString.ToLower.StartsWith("thermoire")) Or (AnalysisEngine.singleton().BasePlatform = AnalysisEngine.Equipment_t.Thermoire) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.Thermoire_Abbe) Then
            nfarmotion = "Jog Up"
            nnearmotion = "Jog Down"
            nmotioncontrolname = "Sample Height"
            necp_mode = True

        ElseIf (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.ISM_TTSM) Or ((AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.IBruteMk3) And (Globals.singleton.TtsmMachineControls.Initialized = True)) Then
            nfarmotion = "Jog Grating Down"
            nnearmotion = "Jog Grating Up"
            nmotioncontrolname = "Machine Controls"

        ElseIf (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp1) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp2) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp3) Then
            nfarmotion = "Jog Down"
            nnearmotion = "Jog Up"
            nmotioncontrolname = "Optics Height"

        Else
            nfarmotion = "Jog Down"
            nnearmotion = "Jog Up"
            nmotioncontrolname = "Grating Height"
        End If

        ' PartMotion is used for the platform family tested first above, and a separate source for
        ' the three equipment types of the third label branch. FringeMotion covers everything
        ' else, including the equipment that got the "Machine Controls" labels.
        If (AnalysisEngine.singleton().BasePlatform.ToString.ToLower.StartsWith("thermoire")) Or (AnalysisEngine.singleton().BasePlatform = AnalysisEngine.Equipment_t.Thermoire) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.Thermoire_Abbe) Then
            ncontrolsource = MotionControl.ControlSourceValue.PartMotion
        ElseIf (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp1) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp2) Or (AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.AkroTemp3) Then
            ncontrolsource = MotionControl.ControlSourceValue.Misumi
        Else
            ncontrolsource = MotionControl.ControlSourceValue.FringeMotion
        End If

        ' Both constructor arguments must be settled before this line. The shared MotionControl is
        ' replaced on each call, not reused.
        Globals.Singleton.MotionControl = New MotionControl(necp_mode, ncontrolsource)

        ' For the two listed types, the measurement position is not copied from the recipe and the
        ' property is left as constructed.
        Select Case AnalysisEngine.singleton().Equipment
            Case AnalysisEngine.Equipment_t.UIDI,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_SCD

                'do nothing

            Case Else
                Globals.Singleton.MotionControl.MeasurementPosition = Me.mRecipeTool.Recipe.MotionSystemMeasurementPosition
        End Select

        ' These handlers resize the host window and disable or re-enable the main form around
        ' automatic moves. They are attached to the instance just created.
        AddHandler Globals.Singleton.MotionControl.PanelResized, AddressOf mMotionControl_PanelResized
        AddHandler Globals.Singleton.MotionControl.AutoMoveStart, AddressOf mMotionControl_AutoMoveStart
        AddHandler Globals.Singleton.MotionControl.AutoMoveEnd, AddressOf mMotionControl_AutoMoveEnd

        Globals.Singleton.MotionControl.FarMotion = nfarmotion
        Globals.Singleton.MotionControl.NearMotion = nnearmotion

        ' The tool window is created after MotionControl so that its client area can be sized from
        ' MotionControl.Control below.
        Me.myHeightControl = New frmFixedToolWindow
        AddHandler myHeightControl.Deactivate, AddressOf myHeightControl_Deactivate
        myHeightControl.Text = nmotioncontrolname
        myHeightControl.MdiParent = Me

        ' Micron is used for the listed lab types and the user's grating-position unit for the
        ' second group. The three empty cases leave PositionUnit untouched, and all other types
        ' use the user's sample-position unit. Configured units reach units.length through their
        ' ToString text.
        Select Case AnalysisEngine.singleton().Equipment

            Case AnalysisEngine.Equipment_t.Thermoire_Abbe_DFP,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_Dual,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_Lidless,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_Inline,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_ISM

                Globals.Singleton.MotionControl.PositionUnit = units.length.micron
            Case AnalysisEngine.Equipment_t.BruteMK1,
                 AnalysisEngine.Equipment_t.IBruteMk3,
                 AnalysisEngine.Equipment_t.EQUIPMENT_TTSM_JS,
                 AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_1000,
                 AnalysisEngine.Equipment_t.EQUIPMENT_CHEETAH_500

                Globals.Singleton.MotionControl.PositionUnit = New units.length(UserConfiguration.Singleton.GratingPositionUnits.ToString)

            Case AnalysisEngine.Equipment_t.AkroTemp2

            Case AnalysisEngine.Equipment_t.AkroTemp3

            Case AnalysisEngine.Equipment_t.AkroTemp1

            Case Else
                Globals.Singleton.MotionControl.PositionUnit = New units.length(UserConfiguration.Singleton.SamplePositionUnits.ToString)
        End Select

        ' The motion panel sits at the window's origin. The extra panels below are placed from its
        ' height or Bottom, so it must be added and the window sized first.
        myHeightControl.Controls.Add(Globals.Singleton.MotionControl.Control)

        'height control window Height should have no white space above or below the control container's contents
        myHeightControl.ClientSize = New Size(Globals.Singleton.MotionControl.Control.Size.Width, Globals.Singleton.MotionControl.Control.Size.Height)

        ' Stacks one equipment-specific panel under the motion panel and sets the client height to
        ' that panel's Bottom. Example: a motion panel 300 pixels high puts the extra panel at
        ' y=300. If that panel is 120 high, the client height becomes 420.
        Select Case AnalysisEngine.singleton().Equipment

            Case AnalysisEngine.Equipment_t.ISM_TTSM

                ' For ISM_TTSM, a new IsmMachineControls is created on each call. Its buttons are
                ' wired to handlers that drive mIsmPlc or the fringe-motion driver.
                Me.mIsmMachineControls = New IsmMachineControls
                Me.mIsmMachineControls.Control.Location = New Point(0, Me.myHeightControl.ClientSize.Height)
                Me.myHeightControl.Controls.Add(Me.mIsmMachineControls.Control)
                AddHandler Me.mIsmMachineControls.ConfigureExternalLight, AddressOf Me.mIsmMachineControls_ConfigureExternalLight
                AddHandler Me.mIsmMachineControls.SetGratingToLoadUnload, AddressOf Me.mIsmMachineControls_SetGratingToLoadUnload
                AddHandler Me.mIsmMachineControls.SetGratingToMeasurementPosition1, AddressOf mIsmMachineControls_SetGratingToMeasurementPosition1
                AddHandler Me.mIsmMachineControls.SetGratingToMeasurementPosition2, AddressOf mIsmMachineControls_SetGratingToMeasurementPosition2
                AddHandler Me.mIsmMachineControls.ConfigureInternalLight, AddressOf Me.mIsmMachineControls_ConfigureInternalLight
                AddHandler Me.mIsmMachineControls.ExtendPins, AddressOf Me.mIsmMachineControls_ExtendPins
                AddHandler Me.mIsmMachineControls.RetractPins, AddressOf Me.mIsmMachineControls_RetractPins
                AddHandler Me.mIsmMachineControls.Vacuum, AddressOf Me.mIsmMachineControls_Vacuum
                Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Me.mIsmMachineControls.Control.Bottom)

                ' The PLC status is read once as a bit mask to preset the panel. Bit 16 shows the
                ' external light on and 32 the internal light; these only ever set True. Bit 4
                ' marks the pins extended and locks grating movement and the motion panel, bit 2
                ' marks them retracted, and bit 8 sets vacuum on, else off. Example: status 20
                ' (16+4) shows the external light on, pins extended and motion disabled. If bits 4
                ' and 2 are both set, the retracted state is applied last and wins.
                Dim nmachinestate As Integer = CInt(mIsmPlc.Status)
                If (nmachinestate And 16) = 16 Then
                    Me.mIsmMachineControls.ExternalLight = True
                End If
                If (nmachinestate And 32) = 32 Then
                    Me.mIsmMachineControls.InternalLight = True
                End If
                If (nmachinestate And 4) = 4 Then
                    Me.mIsmMachineControls.GratingMovementButtonsEnabled = False
                    Me.mIsmMachineControls.SetPinState(IsmPlc.PinStateValue.Extended)
                    Globals.Singleton.MotionControl.Control.Enabled = False
                End If
                If (nmachinestate And 2) = 2 Then
                    Me.mIsmMachineControls.SetPinState(IsmPlc.PinStateValue.Retracted)
                End If
                If (nmachinestate And 8) = 8 Then
                    Me.mIsmMachineControls.SetVacuumState(True)
                Else
                    Me.mIsmMachineControls.SetVacuumState(False)
                End If


            ' The shared loader panels are embedded only when their controller reports
            ' Initialized. Otherwise the window keeps just the motion panel.
            Case AnalysisEngine.Equipment_t.IBruteMk3

                If Globals.Singleton.TtsmMachineControls.Initialized = True Then
                    Globals.Singleton.TtsmMachineControls.Control.Location = New Point(0, Globals.Singleton.MotionControl.Control.Bottom)
                    Me.myHeightControl.Controls.Add(Globals.Singleton.TtsmMachineControls.Control)
                    Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Globals.Singleton.TtsmMachineControls.Control.Bottom)
                End If

            Case AnalysisEngine.Equipment_t.Thermoire_Abbe_SCD,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_ISM

                If Globals.Singleton.ModuleLoaderControls.Initialized = True Then
                    Globals.Singleton.ModuleLoaderControls.Control.Location = New Point(0, Globals.Singleton.MotionControl.Control.Bottom)
                    Me.myHeightControl.Controls.Add(Globals.Singleton.ModuleLoaderControls.Control)
                    Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Globals.Singleton.ModuleLoaderControls.Control.Bottom)
                End If

            Case Else
                'do nothing
        End Select

        ' Places the tool window against the camera form's right edge, aligned with its top.
        ' Without a camera form, the window keeps its default MDI position.
        If Me.myCameraForm IsNot Nothing Then
            Me.myHeightControl.Location = New Point(Me.myCameraForm.Right, Me.myCameraForm.Top)
        End If

    End Sub

    ''' <summary>
    ''' Raised when the motion panel changes size. Re-stacks the same equipment-specific panel under
    ''' the panel's new Bottom and resizes the window, mirroring the layout step in
    ''' NewHeightControlWindow.
    ''' </summary>
    Private Sub mMotionControl_PanelResized(ByVal sender As System.Object)

        Select Case AnalysisEngine.singleton().Equipment

            Case AnalysisEngine.Equipment_t.IBruteMk3

                If Globals.Singleton.TtsmMachineControls.Initialized = True Then
                    Globals.Singleton.TtsmMachineControls.Control.Location = New Point(0, Globals.Singleton.MotionControl.Control.Bottom)
                    Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Globals.Singleton.TtsmMachineControls.Control.Bottom)
                End If

            Case AnalysisEngine.Equipment_t.Thermoire_Abbe_SCD,
                 AnalysisEngine.Equipment_t.Thermoire_Abbe_ISM

                If Globals.Singleton.ModuleLoaderControls.Initialized = True Then
                    Globals.Singleton.ModuleLoaderControls.Control.Location = New Point(0, Globals.Singleton.MotionControl.Control.Bottom)
                    Me.myHeightControl.Controls.Add(Globals.Singleton.ModuleLoaderControls.Control)
                    Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Globals.Singleton.ModuleLoaderControls.Control.Bottom)
                End If

            Case AnalysisEngine.Equipment_t.ISM_TTSM

                ' The Nothing test covers a panel that was never built. The other branches test
                ' the shared controllers' Initialized flag instead.
                If Me.mIsmMachineControls IsNot Nothing Then
                    Me.mIsmMachineControls.Control.Location = New Point(0, Globals.Singleton.MotionControl.Control.Bottom)
                    Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Me.mIsmMachineControls.Control.Bottom)
                End If

            Case Else

                ' Other equipment has only the motion panel, so the client height simply follows
                ' its Bottom.
                Me.myHeightControl.ClientSize = New Size(Me.myHeightControl.ClientSize.Width, Globals.Singleton.MotionControl.Control.Bottom)

        End Select


    End Sub

    ''' <summary>
    ''' Shows MotionControl's moving indicator over the main form and disables the form for an
    ''' automatic move. AutoMoveEnd re-enables the form and removes the same indicator.
    ''' </summary>
    Private Sub mMotionControl_AutoMoveStart(ByVal sender As Object)

        Dim nmovingindicator As VelmeRel.Controls.AlwaysEnabledLabel

        Me.Enabled = False

        nmovingindicator = Globals.Singleton.MotionControl.MovingIndicator
        ' The divisions produce Doubles, which are converted to Integer with rounding for Point.
        ' Example: a client width of 1000 and an indicator width of 200 give x = 500 - 100 = 400.
        nmovingindicator.Location = New Point(ClientSize.Width / 2 - nmovingindicator.Width / 2, Me.Height / 2 - nmovingindicator.Height / 2)
        Me.Controls.Add(nmovingindicator)
        nmovingindicator.BringToFront()

        ' Refresh paints the indicator immediately, rather than waiting for the message loop to
        ' get to it.
        nmovingindicator.Refresh()
        nmovingindicator.Invalidate()
    End Sub

    Private Sub mMotionControl_AutoMoveEnd(ByVal sender As Object)

        Dim nmovingindicator As VelmeRel.Controls.AlwaysEnabledLabel

        Me.Enabled = True

        ' The same indicator instance is fetched from MotionControl, so the label added in
        ' AutoMoveStart is the one removed.
        nmovingindicator = Globals.Singleton.MotionControl.MovingIndicator
        Me.Controls.Remove(nmovingindicator)
    End Sub


    ''' <summary>
    ''' Invoke runs the handler on the form's thread and waits for it to finish. The handler reads
    ''' shared controller state and can start an acquisition.
    ''' </summary>
    Private Sub mTtsmMachineControls_StartButtonStateChanged(sender As Object, ButtonState As Boolean)
        Me.Invoke(New TtsmMachineControls.TtsmMachineControls_ButtonStateChangedDelegate(AddressOf Me.mTtsmMachineControls_StartButtonStateChanged_Handler), sender, ButtonState)
    End Sub

    Private Sub mTtsmMachineControls_StartButtonStateChanged_Handler(ByVal sender As Object, ByVal ButtonState As Boolean)
        ' A press starts an acquisition only when the E-Stop is not engaged and both
        ' load-on-acquire and unload-after-acquire are on. The loader must also be neither at Load
        ' nor in an Unknown position. With either option off, the press is ignored here.
        If ButtonState = True Then
            'start button pressed
            If Globals.Singleton.TtsmMachineControls.EStopButtonEngaged Then Exit Sub

            If (Globals.Singleton.TtsmMachineControls.LoadOnAcquire = True) AndAlso
                (Globals.Singleton.TtsmMachineControls.UnloadAfterAcquire = True) Then

                Select Case Globals.Singleton.TtsmMachineControls.SampleLoaderPosition
                    Case TtsmMachineControls.SampleLoaderPositionValue.Load,
                         TtsmMachineControls.SampleLoaderPositionValue.Unknown
                        'do nothing
                    Case Else
                        Me.myCameraForm.Acquire(frmCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                End Select
            End If
        End If
    End Sub

    Private Sub mTtsmMachineControls_EStopButtonStateChanged(sender As Object, ButtonState As Boolean)
        Me.Invoke(New TtsmMachineControls.TtsmMachineControls_ButtonStateChangedDelegate(AddressOf Me.mTtsmMachineControls_EStopButtonStateChanged_Handler), sender, ButtonState)
    End Sub

    ''' <summary>
    ''' A press hides the loader progress label, re-enables the main form (undoing the disable from
    ''' a loader move) and shows the E-Stop banner. A release hides the banner and resets the loader
    ''' controls only when the position is Unknown. It then restores the camera form, the main menu
    ''' and the cursor.
    ''' </summary>
    Private Sub mTtsmMachineControls_EStopButtonStateChanged_Handler(ByVal sender As Object, ByVal ButtonState As Boolean)
        If ButtonState = True Then
            'E-Stop button pressed
            Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Visible = False
            Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Refresh()

            Me.Enabled = True
            ShowEstop("The sample loader E-Stop button is engaged.")

        Else
            'E-Stop button released
            HideEstop()
            Select Case Globals.Singleton.TtsmMachineControls.SampleLoaderPosition
                Case TtsmMachineControls.SampleLoaderPositionValue.Unknown
                    Globals.Singleton.TtsmMachineControls.ResetControls()
            End Select
            Me.myCameraForm.Enabled = True
            EnableMainMenu(True)
            Me.Cursor = Cursors.Default
        End If
    End Sub


    Private Sub mTtsmMachineControls_SampleLoaderMoveStart(sender As Object, Destination As TtsmMachineControls.SampleLoaderPositionValue)

        ' Before a move toward Load with load-on-acquire on, the scanning light is switched on,
        ' but only if a scanning camera is initialized.
        If (Destination = TtsmMachineControls.SampleLoaderPositionValue.Load) And (Globals.Singleton.TtsmMachineControls.LoadOnAcquire = True) Then
            If Globals.Singleton.ScanningCamera.Initialized = True Then
                Globals.Singleton.Ttsm_Plc.ScanningLight = True
            End If
        End If

        ' The label text is the destination name plus "ing...", so Load gives "Loading..." and
        ' Unload gives "Unloading...". The form stays disabled until SampleLoaderMoveEnd.
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Text = Destination.ToString & "ing..."
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Location = New Point(ClientSize.Width / 2 - Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Width / 2, ClientSize.Height / 2 - Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Height / 2)
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Visible = True
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.BringToFront()
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = False
    End Sub

    Private Sub mTtsmMachineControls_SampleLoaderMoveEnd(sender As Object, Destination As TtsmMachineControls.SampleLoaderPositionValue)
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Visible = False
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = True
        ' An Unknown destination at the end of a move is treated as an E-Stop interruption.
        ' Arriving at Load with load-on-acquire on first scans when a scanning camera is
        ' initialized, keeping the result in LastScanResults. It then acquires in either case.
        Select Case Destination
            Case TtsmMachineControls.SampleLoaderPositionValue.Unknown
                ShowEstop("The sample loader E-Stop button is engaged.")
            Case TtsmMachineControls.SampleLoaderPositionValue.Load
                If (Globals.Singleton.TtsmMachineControls.LoadOnAcquire = True) Then
                    If Globals.Singleton.ScanningCamera.Initialized = True Then
                        Globals.Singleton.LastScanResults = Globals.Singleton.ScanningCamera.Scan(False)
                        Globals.Singleton.ScanningCamera.ScanningIndicator.Visible = False
                        Globals.Singleton.ScanningCamera.ScanningIndicator.Refresh()
                        Me.Enabled = True

                    End If
                    Me.myCameraForm.Acquire(frmCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shown while the loader searches for its unload sensor. The move-end handler hides the same
    ''' label and re-enables the form.
    ''' </summary>
    Private Sub mTtsmMachineControls_SampleLoaderSeekingUnloadPosition(sender As Object)
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Text = "Finding Unload Sensor..."
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Location = New Point(ClientSize.Width / 2 - Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Width / 2, ClientSize.Height / 2 - Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Height / 2)

        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Visible = True
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.BringToFront()
        Globals.Singleton.TtsmMachineControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = False
    End Sub

    Private Sub mIsmMachineControls_ConfigureExternalLight(ByVal sender As Object, ByVal state As Boolean)
        ' The light handlers pass the requested on/off state straight to mIsmPlc.
        Me.mIsmPlc.ExternalLight = state
    End Sub

    Private Sub mIsmMachineControls_SetGratingToLoadUnload(sender As Object)
        ' 400 mil is an arbitrarily chosen location which provides a 
        ' large enough gap for there to be clearance when someone loads
        ' a sample by hand.
        Engine.DriverMgr.singleton.drv_fringe_motion().abs_pos(
            New Utility.Single_w_length(0, Utility.units.length.mil()),
            New Utility.Single_w_length(400, Utility.units.length.mil()))
    End Sub

    ''' <summary>
    ''' The target is read from the current ISM settings at click time, so changed settings apply to
    ''' the next press.
    ''' </summary>
    Private Sub mIsmMachineControls_SetGratingToMeasurementPosition1(sender As Object)
        Engine.DriverMgr.singleton.drv_fringe_motion().
            abs_pos(Globals.Singleton.CurrentIsmSettings.Measurement1GratingPosition,
                New Utility.Single_w_length(400, Utility.units.length.mil()))
    End Sub

    Private Sub mIsmMachineControls_SetGratingToMeasurementPosition2(sender As Object)
        Engine.DriverMgr.singleton.drv_fringe_motion().
            abs_pos(Globals.Singleton.CurrentIsmSettings.Measurement2GratingPosition,
                New Utility.Single_w_length(400, Utility.units.length.mil()))
    End Sub

    Private Sub mIsmMachineControls_ConfigureInternalLight(ByVal sender As Object, ByVal state As Boolean)
        Me.mIsmPlc.InternalLight = state
    End Sub

    Private Sub mIsmMachineControls_ExtendPins(sender As Object)
        ' The pin and vacuum handlers each pass False as their last argument. The vacuum handler
        ' forwards the requested state first.
        Me.mIsmPlc.ExtendPins(False)
    End Sub

    Private Sub mIsmMachineControls_RetractPins(sender As Object)
        Me.mIsmPlc.RetractPins(False)
    End Sub

    Private Sub mIsmMachineControls_Vacuum(sender As Object, state As Boolean)
        Me.mIsmPlc.Vacuum(state, False)
    End Sub


    ''' <summary>
    ''' Uses the same pattern as the sample-loader handlers, but with the module loader's own
    ''' progress label. The form stays disabled until LoaderMoveEnd.
    ''' </summary>
    Private Sub mModuleLoaderControls_LoaderMoveStart(sender As Object, Destination As ModuleLoaderControls.LoaderPositionValue)
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Text = Destination.ToString & "ing..."
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Location = New Point(ClientSize.Width / 2 - Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Width / 2, ClientSize.Height / 2 - Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Height / 2)
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Visible = True
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.BringToFront()
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = False
    End Sub

    Private Sub mModuleLoaderControls_LoaderMoveEnd(sender As Object, Destination As ModuleLoaderControls.LoaderPositionValue)
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Visible = False
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = True
    End Sub

    Private Sub mModuleLoaderControls_LoaderSeekingUnloadPosition(sender As Object)
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Text = "Finding Unload Sensor..."
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Location = New Point(ClientSize.Width / 2 - Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Width / 2, ClientSize.Height / 2 - Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Height / 2)

        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Visible = True
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.BringToFront()
        Globals.Singleton.ModuleLoaderControls.LoadUnloadProgressIndicator.Refresh()

        Me.Enabled = False
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ExitApplication(True)
    End Sub

    ''' <summary>
    ''' Engine warnings are acted on only for the five listed base platforms; all other platforms
    ''' ignore them. Invoke moves the work onto the form's thread.
    ''' </summary>
    Private Sub Engine_WARNING(e As EventWarning)

        Select Case AnalysisEngine.singleton().BasePlatform

            Case AnalysisEngine.Equipment_t.Thermoire,
                 AnalysisEngine.Equipment_t.Thermoire_Mk2,
                 AnalysisEngine.Equipment_t.Thermoire_Mk2_Lidless,
                 AnalysisEngine.Equipment_t.Thermoire_Mk3,
                 AnalysisEngine.Equipment_t.Thermoire_Mk3_Lidless

                Me.Invoke(New VelmeRel.Engine.EventMgr.WARNING_delegate(AddressOf Engine_WARNING_Handler), e)
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Builds a title-bar warning from the driver message codes. Code 8 sets "GLASS LID OPEN", and
    ''' code 4 overrides it with "OVEN LID OPEN" when both are present. Code 128 appends " (MOTION
    ''' ENABLED)" and asks for the form to be enabled. Example: codes 4 and 128 give "OVEN LID OPEN
    ''' (MOTION ENABLED)" with the form enabled, while code 8 alone disables the form.
    ''' </summary>
    Private Sub Engine_WARNING_Handler(e As EventWarning)

        Dim nWarningMessage As String
        Dim nEnableStateNeeded As Boolean?

        If (From x As VelmeRel.Engine.DriverMessage In e.Messages
            Where x.Code = 8UL).Any = True Then

            nWarningMessage = "GLASS LID OPEN"
            nEnableStateNeeded = False
        End If

        If (From x As VelmeRel.Engine.DriverMessage In e.Messages
            Where x.Code = 4UL).Any = True Then

            nWarningMessage = "OVEN LID OPEN"
            nEnableStateNeeded = False
        End If

        If (From x As VelmeRel.Engine.DriverMessage In e.Messages
            Where x.Code = 128UL).Any = True Then

            ' This works even when no lid message was set, because VB concatenation treats Nothing
            ' as an empty string. The title then reads just " (MOTION ENABLED)".
            nWarningMessage &= " (MOTION ENABLED)"
            nEnableStateNeeded = True
        End If

        If Not String.IsNullOrWhiteSpace(nWarningMessage) Then
            Dim nstart As Integer

            ' Any earlier " *** ... ***" suffix is cut off before the new one is appended, so
            ' repeated warnings replace each other instead of piling up. Example: "Main *** OVEN
            ' LID OPEN ***" becomes "Main" before the new suffix is added.
            nstart = Me.Text.IndexOf(" ***")
            If nstart > -1 Then
                Me.Text = Me.Text.Remove(nstart)
            End If
            Me.Text &= " *** " & nWarningMessage & " ***"
        End If

        ' Nothing means none of the three codes matched. The nullable type keeps that case apart
        ' from an explicit False, and only that case calls WarningsCleared.
        If nEnableStateNeeded IsNot Nothing Then
            Me.Enabled = CBool(nEnableStateNeeded)
        Else
            WarningsCleared()
        End If
    End Sub

End Class
