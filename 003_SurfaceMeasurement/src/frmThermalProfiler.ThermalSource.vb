' Switches the thermal profiler form between radiant heating and the Sub Room Module's convective
' heating. It also keeps the form's title, enabled state, table columns and analysis tab pages in
' step with engine events. The switch runs as one chain from the toolbar click: a license check, a
' selection dialog, an information message, a door-position poll on AXP2/AXP3, a probe of the COM3
' controller when going convective, shutdown of the current source, initialization of the new one
' and a driver check. Only after all of that is Globals.Singleton.ThermalSource updated and the
' grid, icon and tooltip refreshed. Engine event handlers filter by platform, visibility or
' profile index, then hand their UI work to the form's thread with Me.Invoke.
Imports VelmeRel
Imports VelmeRel.Controls
Imports VelmeRel.Controls.VB
Imports VelmeRel.Engine
Imports VelmeRel.Engine.AnalysisEngine
Imports VelmeRel.Engine.ThermalProfiler
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms
Imports System.Threading

Partial Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

    Private Sub tsslThermalSource_Click(sender As Object, e As EventArgs) Handles tsslThermalSource.Click
        ' The whole switch is skipped while a profile is running, so the click does nothing
        ' mid-profile and the heat source can never change under an active run.
        If ThermalProfiler.singleton.IsRunning = False Then
            'check systems requirements for convective mode
            If License.LicenseCheck.HasLicense(License.LicenseName.SRM) = False Then
                ' Without the SRM license the click ends here for both directions, even though
                ' only convective mode needs the module.
                MessageBox.Show("A license is required to run the Sub Room module.", "Software Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' newSource is the opposite of the current source; the dialog's answer must match it
            ' or the change is abandoned.
            Dim newSource As ThermalSource_t
            Dim strParams As String
            Select Case Globals.Singleton.ThermalSource
                Case ThermalSource_t.Radiant
                    strParams = "Configure Thermal Profiler to use the Sub Room Module?"
                    newSource = ThermalSource_t.Convective
                Case ThermalSource_t.Convective
                    strParams = "Configure Thermal Profiler to use the oven radiant heaters?"
                    newSource = ThermalSource_t.Radiant
            End Select
            ' The dialog returns Nothing, which converts to the enum's default value, when the
            ' user cancels or keeps the current source; any result other than the expected
            ' opposite exits without touching hardware.
            If LaunchThermalSourceDialog() <> newSource Then
                Exit Sub
            End If

            Dim baseName As String = AnalysisEngine.singleton().Equipment.ToString
            ' Strips the "TherMoire_" prefix only for the user-facing text below; e.g. an
            ' Equipment value named TherMoire_AXP3 is shown as AXP3.
            If baseName.StartsWith("TherMoire_") Then baseName = baseName.Replace("TherMoire_", String.Empty)

            Dim IRHeaterAction As String
            ' On AXP2/AXP3 the IR heater step is stated without a setpoint; other platforms tell
            ' the user which controller setpoint is used to disable it.
            Select Case AnalysisEngine.singleton.BasePlatform
                Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3
                    IRHeaterAction = "2. The IR heater will be disabled."
                Case Else
                    IRHeaterAction = "2. The IR heater will be disabled by setting the " & baseName & " controller setpoint to -260°C."
            End Select

            'Present a confirmation dialog to the User.
            Select Case newSource
                Case ThermalSource_t.Radiant
                    strParams = "1. Make sure that the Sub Room Module sample enclosure has been removed from the oven chamber as described in the User Manual. Failure to do so could damage both the " & baseName & " and Sub Room Module." & vbCr & vbCr & _
                                "2. The IR heater will be enabled." & vbCr & vbCr & _
                                "3. The " & baseName & " Process 1 thermocouple will be used for feedback control of the " & baseName & " IR heater."
                Case ThermalSource_t.Convective
                    strParams = "1. Place the Sub Room Module sample enclosure inside the oven chamber and make all connections as described in the User Manual." & vbCr & vbCr & _
                                IRHeaterAction & vbCr & vbCr & _
                                "3. The thermocouple connected to the Sub Room Module temperature controller will be used for feedback control of the Sub Room Module chiller/heater. The non-feedback " & baseName & " controller thermocouples can still be used for monitoring."
            End Select
            ' Purely informational: OK is the only button, so the user cannot cancel the switch
            ' from this message.
            MessageBox.Show(strParams, "Thermal Mode Change Info", MessageBoxButtons.OK, MessageBoxIcon.Information)

            'Test the proper placement of the Sub Room Module (with respect to oven configuration).
            Select Case AnalysisEngine.singleton.BasePlatform
                ' Only AXP2/AXP3 report the rear Aux Door through driver messages, so the
                ' placement check runs for them alone; other platforms go straight to the
                ' controller test.
                Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3
                    ' Polls the current driver messages until the door state matches the target
                    ' mode; the user may retry as often as needed, and any answer other than Yes
                    ' abandons the switch with nothing changed yet.
                    Do
                        Select Case newSource
                            Case ThermalSource_t.Radiant
                                ' Radiant needs the AUX_DOOR_CLOSED disable reason to be absent
                                ' from the driver messages.
                                If DriverMgr.singleton.Messages.Any(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DISABLE_REAR_OVEN_CONFIG_AUX_DOOR_CLOSED) = False Then
                                    Exit Do
                                ElseIf MessageBox.Show("Thermal Profiler cannot operate in Radiant mode until the Sub Room Module has been removed from the oven." & vbCr & _
                                                       "(i.e. 'Aux Door' at rear of oven is slid CLOSED.)" & vbCr & _
                                                       "Check again?", "Hardware Configuration Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) <> Windows.Forms.DialogResult.Yes Then
                                    Exit Sub
                                End If
                            Case ThermalSource_t.Convective
                                ' Convective needs the same AUX_DOOR_CLOSED reason to be present,
                                ' the reverse of the radiant test.
                                If DriverMgr.singleton.Messages.Any(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DISABLE_REAR_OVEN_CONFIG_AUX_DOOR_CLOSED) Then
                                    Exit Do
                                ElseIf MessageBox.Show("Thermal Profiler cannot run the Sub Room Module until it is properly installed in the oven." & vbCr & _
                                                       "(i.e. 'Aux Door' at rear of oven is slid OPEN.)" & vbCr & _
                                                       "Check again?", "Hardware Configuration Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) <> Windows.Forms.DialogResult.Yes Then
                                    Exit Sub
                                End If
                        End Select
                    Loop
            End Select

            'Test the communication of the new temperature controller.
            Dim ModelNumber As Integer
            ' Only a switch to convective probes the new controller first; a switch to radiant
            ' relies on InitThermalSource below to report failure.
            Select Case newSource
                Case ThermalSource_t.Convective
                    ' A throwaway connection on COM3 at 19200 baud with address 1, used only to
                    ' confirm the controller answers and is the expected model.
                    Dim F4 As New TemperatureControllers.WatlowSeriesF4("COM3", TemperatureControllers.WatlowSeriesF4.BaudRateValue.B19200, 1)
                    Try
                        ' An Init failure aborts immediately; the probe was never opened, so there
                        ' is nothing to shut down on this path.
                        F4.Init()
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Computer Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End Try
                    ' Retries ReadModel until it succeeds or the user answers No; the No path
                    ' shuts the probe down before leaving.
                    Do
                        Try
                            ModelNumber = F4.ReadModel
                            Exit Do
                        Catch ex As Exception
                            Select Case MessageBox.Show("There was a problem communicating with the Sub Room Module temperature controller (Watlow Series F4) on COM3." & vbCr & _
                                                        "Check again?", "Hardware Connection Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                                Case Windows.Forms.DialogResult.Yes
                                    'Let the Loop continue.
                                Case Windows.Forms.DialogResult.No
                                    MessageBox.Show("The Thermal Source will not be changed.", "Hardware Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    F4.ShutDown()
                                    Exit Sub
                            End Select
                        End Try
                    Loop
                    ' The probe is shut down before the model check and before the engine shuts
                    ' down the old source and initializes the new one, so it is closed whenever
                    ' those later steps run.
                    F4.ShutDown()
                    ' Any model number other than the single expected value stops the switch; the
                    ' old source is still active at this point.
                    If ModelNumber <> 5270 Then
                        MessageBox.Show("Incorrect Sub Room Module temperature controller detected on COM3." & vbCr & _
                                        "The Thermal Source will not be changed.", "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
            End Select

            'Disable the current temperature controller.
            Try
                ' From here on the old source is being shut down, so failures are handled by
                ' ending the application rather than by returning to a half-switched state.
                AnalysisEngine.singleton.ShutdownThermalSource()
            Catch ex As Exception
                Select Case Globals.Singleton.ThermalSource
                    Case ThermalSource_t.Radiant
                        ' Radiant shutdown failures always end the program; the message names the
                        ' platform with underscores removed, e.g. TherMoire_AXP2 becomes
                        ' TherMoireAXP2.
                        strParams = "There was an error setting the " & AnalysisEngine.singleton.BasePlatform.ToString.Replace("_", String.Empty) & " temperature controller to its idle setpoint."
                        MessageBox.Show(strParams & vbCr & vbCr & _
                                        "Thermal Profiler/Surface Measurement will now close.", _
                                        "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    Case ThermalSource_t.Convective
                        strParams = ex.Message & " " & DriverMgr.singleton.drv_temperature_controller().msg
                        ' When leaving convective mode, an exception text containing "f4"
                        ' (case-insensitive) is only logged and the switch continues; any other
                        ' shutdown error ends the application.
                        If ex.Message.ToLower.Contains("f4") = False Then
                            LogFile.error("ThermalProfiler", strParams)
                            MessageBox.Show(strParams & vbCr & vbCr & _
                                            "Thermal Profiler/Surface Measurement will now close.", _
                                            "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End
                        Else
                            LogFile.error("ThermalProfiler", strParams)
                        End If
                End Select
            End Try

            'Initialize the new temperature controller.
            Try
                ' An initialization failure for either source is logged together with the
                ' temperature controller driver's message and ends the application, because the
                ' old source is already shut down.
                AnalysisEngine.singleton.InitThermalSource(newSource)
            Catch ex As Exception
                Select Case newSource
                    Case ThermalSource_t.Radiant
                        strParams = "There was an unexpected error initializing the " & AnalysisEngine.singleton.BasePlatform.ToString.Replace("_", String.Empty) & " temperature controller: " & ex.Message
                    Case ThermalSource_t.Convective
                        strParams = "There was an unexpected error: " & ex.Message
                End Select
                LogFile.error("ThermalProfiler", strParams & " - " & DriverMgr.singleton.drv_temperature_controller().msg)
                MessageBox.Show(strParams & vbCr & _
                                "Thermal Profiler/Surface Measurement will now close.", _
                                "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            ' Pauses 100 ms after initialization before reading drivers_ready; a driver that is
            ' not ready at that moment ends the application.
            Thread.Sleep(100)
            If DriverMgr.singleton.drivers_ready = False Then
                strParams = "Temperature Controller Driver Failed: " & DriverMgr.singleton.drv_temperature_controller.msg
                LogFile.error("ThermalProfiler", strParams)
                MessageBox.Show(strParams & vbCr & vbCr & _
                                "Thermal Profiler/Surface Measurement will now close.", _
                                "Hardware Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' The global source is committed only after every check above has passed, so any
            ' earlier exit leaves the recorded mode unchanged.
            Globals.Singleton.ThermalSource = newSource
            ' Lets pending window messages run before the grid and status strip are rebuilt for
            ' the new mode.
            Windows.Forms.Application.DoEvents()
            Select Case Globals.Singleton.ThermalSource
                Case ThermalSource_t.Radiant
                    tsslThermalSource.Image = myRadiantIcon
                    Select Case AnalysisEngine.singleton.BasePlatform
                        ' Radiant shows the AXP2/AXP3 columns only for AXP2/AXP3, as Convective
                        ' hides them only for AXP2/AXP3, so AXP3_500C shows colPOL instead.
                        Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3
                            AXP2AXP3_SpecificTableColumnsVisible(True)
                        Case Else
                            ' colPOL is touched only if the grid defines it, so its absence is
                            ' tolerated.
                            If mDataGridView.Columns.Contains("colPOL") = True Then
                                mDataGridView.Columns("colPOL").Visible = True
                            End If
                    End Select
                    ' tsslPowerOutputLimit may be Nothing, so it is checked before its visibility
                    ' is set; it is shown only in radiant mode.
                    If tsslPowerOutputLimit IsNot Nothing Then
                        tsslPowerOutputLimit.Visible = True
                    End If
                    strParams = "The equipment is now in Radiant mode."
                    tsslThermalSource.ToolTipText = "Thermal Source: Radiant"
                Case ThermalSource_t.Convective
                    tsslThermalSource.Image = myConvectiveIcon
                    Select Case AnalysisEngine.singleton.BasePlatform
                        Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3
                            AXP2AXP3_SpecificTableColumnsVisible(False)
                        Case Else
                            If mDataGridView.Columns.Contains("colPOL") = True Then
                                mDataGridView.Columns("colPOL").Visible = False
                            End If
                    End Select
                    If tsslPowerOutputLimit IsNot Nothing Then
                        tsslPowerOutputLimit.Visible = False
                    End If
                    strParams = "The Sub Room module is now active."
                    tsslThermalSource.ToolTipText = "Thermal Source: Sub-Room Module"
            End Select
            ' strParams is reused here for the final confirmation, replacing the earlier
            ' instruction text.
            MessageBox.Show(strParams, "Thermal Source Change Notification", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shows the source-selection form preloaded with the current source and with convective
    ''' selection enabled only when the SRM license is present, then returns the chosen source or
    ''' Nothing.
    ''' </summary>
    Private Function LaunchThermalSourceDialog() As ThermalSource_t
        Dim frm As New frmThermalSource
        frm.ThermalSource = Globals.Singleton.ThermalSource
        frm.ConvectiveEnabled = License.LicenseCheck.HasLicense(License.LicenseName.SRM)
        Dim result As DialogResult = frm.ShowDialog(Me)
        ' Cancel or any result other than OK returns Nothing.
        If result <> Windows.Forms.DialogResult.OK Then Return Nothing
        Windows.Forms.Application.DoEvents()
        Dim newSource As ThermalSource_t = frm.ThermalSource
        ' Choosing the source that is already active also returns Nothing, so the caller treats
        ' "no change" and "cancel" alike.
        If newSource = Globals.Singleton.ThermalSource Then Return Nothing
        Return newSource
    End Function

    ''' <summary>
    ''' Shows or hides the grid columns that apply to AXP2/AXP3 in radiant mode, and is called with
    ''' False for convective.
    ''' </summary>
    Private Sub AXP2AXP3_SpecificTableColumnsVisible(Visible As Boolean)
        Dim ColumnesList As New List(Of String)
        ColumnesList.Add("colControlMode")
        ColumnesList.Add("colExhaustSpeedLimit(%)")
        ColumnesList.Add("colExhaustSpeed(%)")
        ColumnesList.Add("colBlowerStatus")
        ColumnesList.Add("colExhaustGateStatus")
        ' The first group is looked up with Contains, so any of these names may be missing from
        ' the grid.
        For Each strColName As String In ColumnesList
            If mDataGridView.Columns.Contains(strColName) = True Then
                mDataGridView.Columns(strColName).Visible = Visible
            End If
        Next

        '// TEMPERATURE COLUMNS
        mDataGridView.Columns("colTHE").Visible = Visible
        mDataGridView.Columns("colTHFT").Visible = Visible
        mDataGridView.Columns("colTHSO").Visible = Visible

        '// PERCENT POWER LIMIT COLUMNS
        mDataGridView.Columns("colBHPOL").Visible = Visible
        mDataGridView.Columns("colBHIMP").Visible = Visible
        mDataGridView.Columns("colBHOMP").Visible = Visible

        '// PERCENT POWER COLUMNS
        mDataGridView.Columns("colBottomHeaterInnerPower(%)").Visible = Visible
        mDataGridView.Columns("colBottomHeaterOuterPower(%)").Visible = Visible
        mDataGridView.Columns("colTopHeaterPower(%)").Visible = Visible
    End Sub


#Region "Table View Events"

    Private Sub lstTable_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs)
    End Sub

    Private Sub ZoomToRegionOfInterest()
    End Sub

#End Region

#Region "AnalysisEngine Handlers"

    ''' <summary>
    ''' Only AXP2/AXP3 messages are forwarded; Me.Invoke runs the handler on the form's thread and
    ''' blocks the caller until it returns.
    ''' </summary>
    Private Sub Engine_MESSAGE(ByVal e As EventMessage)
        Select Case AnalysisEngine.singleton.BasePlatform
            Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3
                Me.Invoke(New EventMgr.MESSAGE_delegate(AddressOf Engine_MESSAGE_Handler), New Object() {e})
        End Select
    End Sub

    Private Sub Engine_MESSAGE_Handler(ByVal e As EventMessage)
        If ThermalProfiler.singleton.IsRunning Then
            '// Override whatever is going on during this profile.
            If (e.Code = 0 And e.PreviousCode = 1) _
            Or (e.Code = 1 And e.PreviousCode = 0) Then
                LogFile.error("ThermalProfiler", "The profile was stopped due to the changed state of the Oven rear Aux Door.")
                ' Messages that arrive while no profile is running are ignored entirely.
                ThermalProfiler.singleton.stop()
            End If
        End If
    End Sub

    Private Sub Engine_WARNING(ByVal e As EventWarning)
        Select Case AnalysisEngine.singleton.BasePlatform
            ' Unlike Engine_MESSAGE, warnings are also forwarded for TherMoire_AXP3_500C.
            Case Equipment_t.TherMoire_AXP2, Equipment_t.TherMoire_AXP3, Equipment_t.TherMoire_AXP3_500C
                Me.Invoke(New EventMgr.WARNING_delegate(AddressOf Engine_WARNING_Handler), New Object() {e})
        End Select
    End Sub

    Private Sub Engine_WARNING_Handler(ByVal e As EventWarning)
        ' During a profile only the front or rear thermocouple-unresponsive reasons matter; a
        ' warning carrying neither is dropped.
        If ThermalProfiler.singleton.IsRunning Then
            '// Only these Warning messages should disturb a profile.
            If (e.Messages.Where(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DISABLE_FRONT_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE).Any _
                OrElse e.Messages.Where(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DISABLE_REAR_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE).Any) = False Then
                Exit Sub
            End If
            ' mUnresponsiveThermocoupleDialog stays set while the modal dialog is open, so a
            ' further warning in that time takes the Else branch and is acknowledged without a
            ' second dialog.
            If ShowUnresponsiveThermocoupleWarningDialogs AndAlso mUnresponsiveThermocoupleDialog Is Nothing Then
                Dim result As DialogResult
                mUnresponsiveThermocoupleDialog = New frmUnresponsiveThermocoupleWarningDialog
                LogFile.info("ThermalProfiler", "About to show the Unresponsive Thermocouple dialog.")
                result = mUnresponsiveThermocoupleDialog.ShowDialog()
                Select Case result
                    Case Windows.Forms.DialogResult.OK
                        '(Re)start the profile
                        LogFile.info("ThermalProfiler", "User pressed 'Continue' on Unresponsive Thermocouple dialog.")
                        ' Continue acknowledges the warning through the temperature controller
                        ' driver so the profile can carry on.
                        DriverMgr.singleton.drv_temperature_controller.UnresponsiveThermocoupleWarningAcknowledge()
                    Case Windows.Forms.DialogResult.Cancel
                        'If time runs out then stop the profile on TimeOut() or close event.
                        If mUnresponsiveThermocoupleDialog.RemainingTime > 0 Then
                            LogFile.info("ThermalProfiler", "User pressed 'Stop' on Unresponsive Thermocouple dialog.")
                            If ThermalProfiler.singleton.IsRunning Then ThermalProfiler.singleton.stop()
                        End If
                End Select
                ' Cleared after every dialog outcome, so the next warning can open a fresh dialog.
                mUnresponsiveThermocoupleDialog = Nothing
            Else
                ' Reached when dialogs are turned off or one is already open; the warning is
                ' acknowledged automatically.
                DriverMgr.singleton.drv_temperature_controller.UnresponsiveThermocoupleWarningAcknowledge()
            End If
        Else
            ' Nullable so that "no matching warning" can be told apart from an explicit True or
            ' False.
            Dim controlsEnabled? As Boolean
            Dim sMsgAppend$
            ' Later checks override earlier ones: an oven lid warning replaces the glass lid text,
            ' and motion enabled appends to whichever text is set and re-enables the form; e.g.
            ' glass lid plus motion gives "GLASS LID OPEN (MOTION ENABLED)" with the form enabled.
            If e.Messages.Where(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DEBUG_FRONT_OVEN_DOOR_OPEN_IR_TECH_UP).Any Then
                sMsgAppend = "GLASS LID OPEN"
                controlsEnabled = False
            End If
            If e.Messages.Where(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DISABLE_FRONT_OVEN_CONFIG_DOOR_OPEN).Any Then
                sMsgAppend = "OVEN LID OPEN"
                controlsEnabled = False
            End If
            If e.Messages.Where(Function(x) x.Code = Engine.Drivers.IDriver.EnableDisableReasons_t.DEBUG_MOTION_ENABLED).Any Then
                sMsgAppend &= " (MOTION ENABLED)"
                controlsEnabled = True
            End If
            ' Any earlier " ***" suffix is cut off before the new one is appended, so the title
            ' carries at most one warning tag.
            If String.IsNullOrWhiteSpace(sMsgAppend) = False Then
                Dim iIndex% = Text.IndexOf(" ***")
                If iIndex > -1 Then
                    Text = Text.Remove(iIndex)
                End If
                Text &= " *** " & sMsgAppend & " ***"
            End If
            ' When none of the three reasons was found, the title tag is removed and the form is
            ' re-enabled, as on a warning clear.
            If controlsEnabled.HasValue Then
                Enabled = controlsEnabled
            Else
                WarningsCleared()
            End If
        End If
    End Sub

    Private Sub Engine_WARNING_CLEAR(ByVal e As EventNoData)
        ' Forwarded for every platform, unlike the message and warning events.
        Me.Invoke(New EventMgr.WARNING_CLEAR_delegate(AddressOf Engine_WARNING_CLEAR_Handler), New Object() {e})
    End Sub

    Private Sub Engine_WARNING_CLEAR_Handler(ByVal e As EventNoData)
        WarningsCleared()
    End Sub

    ''' <summary>
    ''' Removes everything from the first " ***" onward in the title and re-enables the form; a
    ''' title without the tag is left as is.
    ''' </summary>
    Private Sub WarningsCleared()
        Dim iIndex% = Text.IndexOf(" ***")
        If iIndex > -1 Then
            Text = Text.Remove(iIndex)
        End If
        Enabled = True
    End Sub



    Private Sub Engine_ANALYSIS_START(ByVal e As EventResult)
        ' Analysis during pre-profile tracking, with index -1, or while the form is hidden is
        ' ignored; RoiCompleted is reset on the calling thread before the UI work is invoked.
        If Globals.Singleton.PreProfileTrack = False _
        AndAlso e.ProfileAcqIndex <> -1 _
        AndAlso Me.Visible Then
            RoiCompleted = 0
            Me.Invoke(New EventMgr.ANALYSIS_START_delegate(AddressOf Engine_ANALYSIS_START_Handler), New Object() {e})
        End If
    End Sub

    Private Sub Engine_ANALYSIS_START_Handler(ByVal e As EventResult)
        ' Clears the previous acquisition's tab when the index is above 0; each ProfileAcqIndex
        ' maps to the tab page at the same position, so the tab must already exist.
        If e.ProfileAcqIndex > 0 Then
            'clear the parts images and the spreadsheet.
            TabControl1.TabPages(e.ProfileAcqIndex - 1).Controls.Clear()
        End If
        Dim NewTabPage As TabPage
        NewTabPage = TabControl1.TabPages(e.ProfileAcqIndex)
        NewTabPage.Controls.Clear()

        ' With no ROIs the tab just shows "No Parts Found", and no output writer is registered and
        ' no progress bar is shown.
        If e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).RoiCount = 0 Then
            Dim MessageLabel As New Label
            MessageLabel.Text = "No Parts Found"
            MessageLabel.Dock = DockStyle.Fill
            MessageLabel.TextAlign = ContentAlignment.MiddleCenter
            NewTabPage.Controls.Add(MessageLabel)
            Exit Sub
        End If

        'the below must be loaded before running analysis - there is no way to switch these in real time
        If RecipeProcessor.singleton.SaveResults Then
            OutputWriters.Add(e.OutputWriter)
            AddHandler e.OutputWriter.RoiOutputSaveComplete, AddressOf mOutputWriter_RoiOutputSaveComplete
        End If

        'initialize the progress bar
        pbarAnalysisProgress.Maximum = e.RecipeResult.ProfileAcq(e.ProfileAcqIndex).RoiCount
        pbarAnalysisProgress.Value = 0
        pbarAnalysisProgress.Text = "Processing..."
        ' Centres the bar in the tab; e.g. an 800x600 page and a 200x20 bar give a location of
        ' (300, 290).
        pbarAnalysisProgress.Location = New Point(NewTabPage.Width / 2 - pbarAnalysisProgress.Width / 2, NewTabPage.Height / 2 - pbarAnalysisProgress.Height / 2)

        ' Adding the bar to the new page moves it off any earlier page, since a control has one
        ' parent at a time.
        NewTabPage.Controls.Add(pbarAnalysisProgress)
    End Sub

    ''' <summary>
    ''' Only stores progress counts in fields and touches no controls, so no Invoke is needed here.
    ''' </summary>
    Private Sub Engine_ROI_ANALYZED(ByVal e As EventRoiAnalyzed)
        If e.ProfileAcqIndex <> -1 _
        AndAlso Me.Visible Then
            RoiCompleted = e.RoiCompleted
            RoiTotal = e.RoiTotal
        End If
    End Sub

    Private Sub Engine_ANALYSIS_END(ByVal e As EventResult)
        ' The index is zero-padded to four digits, e.g. 7 is logged as 0007 and -1 as -0001.
        LogFile.info("SurfaceMeasurement", "Engine_ANALYSIS_END (ProfileAcqIndex=" & e.ProfileAcqIndex.ToString("D4") & ")")

        ' Skipped only when the form is hidden or when index -1 arrives outside pre-profile
        ' tracking; during pre-profile tracking index -1 is still handled, unlike at analysis
        ' start.
        If Not (Globals.Singleton.PreProfileTrack = False _
        And e.ProfileAcqIndex = -1) _
        AndAlso Me.Visible Then
            Me.Invoke(New EventMgr.ANALYSIS_END_delegate(AddressOf Engine_ANALYSIS_END_Handler), New Object() {e})
        End If
    End Sub

#End Region

End Class
