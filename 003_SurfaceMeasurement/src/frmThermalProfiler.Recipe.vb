' Manages the profiler form's recipe and the dialogs and handlers that drive the temperature
' controller. Assigning Recipe checks the incoming recipe and picks the gauge the viewers show.
' When the thermal profile has really changed, it reloads the profile table, graph and status
' labels, then stores its own copy of the recipe for the ROI viewer. The automated-action list
' taken from the loaded profile is shared state: it decides which oven settings the parameters
' dialog locks as "per profile". Each settings dialog writes accepted values both to the
' temperature controller driver and to the persisted UserConfiguration, and the manual-profiling
' handlers pass their requests on to the ThermalProfiler singleton.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Mail
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Layout
Imports Atalasoft.dotAnnotateExtensions
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.ImageProcessing.Drawing
Imports Atalasoft.Imaging.WavFile.Chunks
Imports Velmerel.Controls.OpenGL
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls.VB
Imports VelmeRel.Controls.VB.CameraViewer
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Graphing.OpenGL
Imports VelmeRel.MotionSystems
Imports VelmeRel.PortIO
Imports VelmeRel.Recipe
Imports VelmeRel.Recipe.AnalysisControls.VB
Imports VelmeRel.SysConfig
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility.PL.VB
Imports SurfaceMeasurement.SharedClasses

Imports ZedGraph

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region "Variables"
    ''' <summary>
    ''' The recipe currently associated with the client application.
    ''' </summary>
    Public Property Recipe() As VelmeRel.Recipe.akx_recipe
        Set(ByVal value As VelmeRel.Recipe.akx_recipe)
            ' Both checks throw before any form state changes: a null recipe is rejected, and so
            ' is a recipe whose descendants differ across temperatures when element positions are
            ' ignored.
            If value Is Nothing Then
                Throw New Exception("Recipe cannot be null")
            ElseIf value.DifferentDescendants(AnalysisRecipeBase.CopyFilter.NoElementPositions) Then
                Throw New Exception("zenvetra_recipe contains different region definitions across temperatures.")
            Else
                ' All further work is skipped when the new recipe matches the stored copy (element
                ' positions ignored), so assigning an equivalent recipe leaves the viewers, table,
                ' graph and labels untouched.
                If mRecipe Is Nothing OrElse Not value.SameAs(mRecipe, AnalysisRecipeBase.CopyFilter.NoElementPositions) Then
                    Dim firstGauge As AnalysisGaugeDefinition = Nothing
                    ' The gauge comes from mRecipeTool's recipe, not from value. Outside OnDemand
                    ' mode, both the ROI viewer and the historical camera view get an empty gauge
                    ' name.
                    If (mRecipeTool.Mode = RecipeTool.ModeValue.OnDemand) Then
                        Dim tList As List(Of AnalysisRecipeBase) = mRecipeTool.Recipe.OnDemand.Descendants
                        ' GetType Is compares exact types, so only elements whose runtime type is
                        ' exactly ROI or Group match, and the first one in descendant order wins.
                        Dim firstROI As AnalysisRecipeBase = (From x As AnalysisRecipeBase In tList Where x.GetType() Is GetType(ROI) Or x.GetType() Is GetType(Group)).FirstOrDefault()
                        If firstROI IsNot Nothing Then
                            ' If that ROI or Group has no local gauges, firstGauge stays Nothing
                            ' and the fallback below runs.
                            firstGauge = firstROI.LocalGauges.FirstOrDefault()
                            If firstGauge IsNot Nothing Then
                                Globals.Singleton.ROIViewer.Gauge = firstGauge.Name
                                HistoricalCameraView.Gauge = firstGauge.Name
                            End If
                        End If

                        ' Fallback order: first the first gauge defined directly on the OnDemand
                        ' recipe, and if there is none, an empty name that clears both viewers.
                        If firstGauge Is Nothing Then
                            If mRecipeTool.Recipe.OnDemand.LocalGauges.Count > 0 Then
                                firstGauge = mRecipeTool.Recipe.OnDemand.LocalGauges(0)
                                Globals.Singleton.ROIViewer.Gauge = firstGauge.Name
                                HistoricalCameraView.Gauge = firstGauge.Name
                            Else
                                Globals.Singleton.ROIViewer.Gauge = String.Empty
                                HistoricalCameraView.Gauge = String.Empty
                            End If
                        End If

                    Else
                        Globals.Singleton.ROIViewer.Gauge = String.Empty
                        HistoricalCameraView.Gauge = String.Empty
                    End If

                    ' A recipe without a profile skips reloading entirely and shows the status
                    ' label in the graph cell instead.
                    If value.Profile IsNot Nothing Then
                        Dim bProfileChange As Boolean = False
                        If mRecipe IsNot Nothing AndAlso mRecipe.Profile IsNot Nothing Then
                            ' A profile that differs only in its source file name counts as
                            ' unchanged, so no reload happens. With no earlier profile, the
                            ' profile is always reloaded.
                            Dim res As Integer = value.Profile.Compare(mRecipe.Profile)
                            If res <> InputProfile.ComparisonResult.Same AndAlso res <> InputProfile.ComparisonResult.DifferentSourceFilename Then
                                bProfileChange = True
                            End If
                        Else
                            bProfileChange = True
                        End If
                        If bProfileChange Then

                            ' The wait cursor and loading label appear before the slow reload. The
                            ' explicit Refresh calls paint them at once, because the UI thread
                            ' stays busy until the end of this block.
                            Me.Cursor = Cursors.WaitCursor
                            lblProfileLoading.Text = "Loading recipe profile..."
                            ' The label is centred, then lifted by half the menu height plus 6
                            ' pixels. For example, a 1000x800 form, a 200x40 label and a 24-pixel
                            ' menu give x = 500 - 100 = 400 and y = 400 - 20 - 12 - 6 = 362.
                            lblProfileLoading.Location = New Point((Me.Width / 2) - (lblProfileLoading.Width / 2), (Me.Height / 2) - (lblProfileLoading.Height / 2) - (MenuStrip1.Height / 2) - (6))
                            lblProfileLoading.Visible = True
                            lblProfileLoading.BringToFront()
                            lblProfileLoading.Refresh()
                            TableLayoutPanel1.Refresh()
                            ClearTable()
                            ClearGraph()
                            ' The processor is given the new recipe before ProcessedProfile is
                            ' read below for the table and graph.
                            RecipeProcessor.singleton.AkxRecipe = value
                            ' Cell (0,0) holds either the graph or the no-profile status label.
                            ' SetChildIndex keeps the graph first in the control collection, so
                            ' the Item(0) checks here and in the no-profile branch find whichever
                            ' one is shown.
                            If TableLayoutPanel1.Controls.Item(0) IsNot ZedGraphControl1 Then
                                TableLayoutPanel1.Controls.RemoveAt(0)
                                TableLayoutPanel1.Controls.Add(ZedGraphControl1, 0, 0)
                                TableLayoutPanel1.Controls.SetChildIndex(ZedGraphControl1, 0)
                            End If

                            ' The previous output profile is dropped. The automated actions come
                            ' from the new input profile, and both the status labels below and the
                            ' oven parameters dialog read them.
                            myOutputProfile = Nothing
                            myLoadedInputProfile = value.Profile
                            mAutomatedProfileActions = VelmeRel.ThermalProfile.Utility.AutomatedActions(myLoadedInputProfile)
                            myInputProfileSteps = RecipeProcessor.singleton.ProcessedProfile
                            LoadTable(myInputProfileSteps)
                            LoadGraph(myInputProfileSteps, "Input Profile: " & Path.GetFileNameWithoutExtension(myLoadedInputProfile.SourceFilename))
                            StartStopToolStripMenuItem.Enabled = True
                            SummaryToolStripMenuItem.Enabled = True

                            ' The label may be absent. On TP_AXP2, TP_AXP2M and TP_CKT_1L its text
                            ' is left as it was. On other platforms it shows PER PROFILE when the
                            ' profile automates the power limit, and the configured limit
                            ' otherwise.
                            If tsslPowerOutputLimit IsNot Nothing Then
                                tsslPowerOutputLimit.Enabled = False
                                Select Case AnalysisEngine.singleton.BasePlatform
                                    Case VelmeRel.Engine.AnalysisEngine.Equipment_t.TP_AXP2, VelmeRel.Engine.AnalysisEngine.Equipment_t.TP_AXP2M, VelmeRel.Engine.AnalysisEngine.Equipment_t.TP_CKT_1L
                                    Case Else
                                        If mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile) Then
                                            tsslPowerOutputLimit.Text = "Power Output Limit: PER PROFILE"
                                        Else
                                            tsslPowerOutputLimit.Text = "Power Output Limit: " & UserConfiguration.Singleton.PowerOutputLimit
                                        End If
                                End Select
                            End If
                            tsslErrorBand.Enabled = False

                            ' A profile that automates the error band overrides the configured
                            ' control criterion for display.
                            If mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Setup_Error_Band) Then
                                tsslErrorBand.Text = "Error Band: PER PROFILE"
                            Else
                                ' Only e_None and e_TemperatureBased set text. Any other criterion
                                ' leaves the previous error-band text in place.
                                Select Case UserConfiguration.Singleton.ControlCriteria
                                    Case VelmeRel.Engine.ThermalProfiler.ControlCriteria_t.e_None
                                        tsslErrorBand.Text = "Error Band: n/a"
                                    Case VelmeRel.Engine.ThermalProfiler.ControlCriteria_t.e_TemperatureBased
                                        tsslErrorBand.Text = "Error Band: " & UserConfiguration.Singleton.ErrorBand.val & " °C"
                                End Select
                            End If
                            ' Hides the loading label and restores the normal cursor that the
                            ' start of this block set.
                            lblProfileLoading.Visible = False
                            lblProfileLoading.Refresh()
                            TableLayoutPanel1.Refresh()
                            Me.Cursor = Cursors.Default
                        End If
                    Else
                        ' The graph is swapped out for the status label. Its text is only set when
                        ' that swap happens, so a label already in place keeps its current text.
                        If TableLayoutPanel1.Controls.Item(0) IsNot lblProfileStatus Then
                            TableLayoutPanel1.Controls.RemoveAt(0)
                            TableLayoutPanel1.Controls.Add(lblProfileStatus, 0, 0)
                            TableLayoutPanel1.Controls.SetChildIndex(lblProfileStatus, 0)
                            lblProfileStatus.Text = "The Recipe in memory does not contain a profile."
                        End If
                    End If

                    ' mRecipe is replaced even when the profile part was unchanged, so the next
                    ' SameAs check at the top of the setter compares against this recipe.
                    mRecipe = New akx_recipe(value, AnalysisRecipeBase.CopyFilter.NoElementPositions) ' copy

                    ' The source size is set to the camera resolution before the OnDemand recipe
                    ' is passed to the ROI viewer.
                    mRecipe.OnDemand.SourceSize = DriverMgr.singleton.drv_camera.resolution
                    Globals.Singleton.ROIViewer.SetRecipe(mRecipe.OnDemand, False)
                    ' The part-tracking search area is drawn only when part tracking is available
                    ' and enabled, and only the first search area's bounds are used. Otherwise the
                    ' bounds are cleared with Nothing.
                    If PartTrackingAvailable AndAlso Globals.Singleton.PartTrackingForm.PartTrackingEnabled Then
                        Globals.Singleton.ROIViewer.PartTrackingSearchAreaBounds = Globals.Singleton.PartTrackingForm.PartTracker.SearchArea(0).Bounds
                    Else
                        Globals.Singleton.ROIViewer.PartTrackingSearchAreaBounds = Nothing
                    End If
                    Globals.Singleton.ROIViewer.Refresh() ' SetRecipe doesn't refresh

                    ' For a recipe named "Board A" loaded from a file "x.rcp", the text reads
                    ' "Recipe: Board A (x.rcp)" and the tooltip holds the full source path. A
                    ' blank source filename leaves only the name.
                    Dim RecipeText As String = "Recipe: " & mRecipe.Name
                    If Not String.IsNullOrWhiteSpace(mRecipe.SourceFilename) Then
                        RecipeText &= " (" & Path.GetFileName(mRecipe.SourceFilename) & ")"
                    End If
                    tsslRecipeInfo.Text = RecipeText
                    tsslRecipeInfo.ToolTipText = mRecipe.SourceFilename

                    clear_tabs()
                End If
            End If
        End Set

        Get
            Return mRecipe
        End Get

    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Sets the blower to the menu item's checked state. A missing controller is ignored, and any
    ''' exception from the driver is reported in a message box instead of propagating.
    ''' </summary>
    Private Sub tsmiBlowerMenuItemClicked(sender As Object, e As System.EventArgs)
        Try
            Dim aTempController As ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
            If aTempController IsNot Nothing Then
                aTempController.blower = tsmiBlower.Checked
            End If
        Catch ex As Exception
            MsgBox("Could not turn blower on. Please check the serial connection and that the system is powered on then restart Thermal Profiler.")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the blower handler: the menu item's checked state becomes the controller's exhaust
    ''' state, and failures are shown in a message box.
    ''' </summary>
    Private Sub tsmiExhaustMenuItemClicked(sender As Object, e As System.EventArgs)
        Try
            Dim aTempController As ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
            If aTempController IsNot Nothing Then
                aTempController.exhaust = tsmiExhaust.Checked
            End If
        Catch ex As Exception
            MsgBox("Could not turn exhaust on. Please check the serial connection and that the system is powered on then restart Thermal Profiler.")
        End Try
    End Sub

    ''' <summary>
    ''' If profile is a move profile, then add a lower and return at the end and ensure all return positions equal the lower position
    ''' </summary>
    ''' <param name="Profile"></param>
    ''' <param name="LowerDistance"></param>
    ''' <returns></returns>
    Private Function AddLowerAndReturnActionsToProfileAcq(
        ByVal Profile As InputProfile,
        ByVal LowerDistance As VelmeRel.Utility.Single_w_length) As InputProfile
        ' Precondition: the profile must not already contain any Lower, Raise or Return
        ' search-area action, or the method throws before changing anything.
        If Profile.ProfileActions.Where(Function(aProfileAction As VelmeRel.ThermalProfile.ProfileAction) _
                                        aProfileAction.Action = ProfileActionValue.LowerSearchArea Or _
                                        aProfileAction.Action = ProfileActionValue.RaiseSearchArea Or _
                                        aProfileAction.Action = ProfileActionValue.ReturnSearchArea).Any Then
            Throw New Exception("Profile already contains Raise / Lower / Return actions and cannot be modified.")
        Else
            ' LowerDistance must be set and at least 1 mil. Anything smaller, including zero and
            ' negative distances, is rejected.
            If LowerDistance Is Nothing Then
                Throw New Exception("LowerDistance cannot be Nothing.")
            ElseIf LowerDistance < New VelmeRel.Utility.Single_w_length(1, VelmeRel.Utility.units.length.mil) Then
                Throw New Exception("LowerDistance cannot be zero or negative.")
            Else
                Dim Output As InputProfile
                ' The new action list starts from the profile's existing actions. Moves are read
                ' again from the original Profile below, so the actions added here are never
                ' scanned as moves.
                Dim NewProfileActions As New VelmeRel.ThermalProfile.ProfileActionList(Profile.ProfileActions)
                ' add the lower at zero if there is no move at zero
                If Not NewProfileActions.Where(Function(aProfileAction As VelmeRel.ThermalProfile.ProfileAction) _
                                                     aProfileAction.Action = ProfileActionValue.MoveSearchArea And _
                                                     aProfileAction._Step = 0).Any Then
                    ' The lower distance travels as a Single_w_unit built from the distance's
                    ' string form.
                    NewProfileActions.Add(New VelmeRel.ThermalProfile.ProfileAction(0, ProfileActionValue.LowerSearchArea, New VelmeRel.Utility.Single_w_unit(LowerDistance.ToString())))
                End If

                ' find all moves, add a return and a lower for each
                Dim ProfileMoves = Profile.ProfileActions.Where(Function(aProfileAction As VelmeRel.ThermalProfile.ProfileAction) _
                                                                    aProfileAction.Action = ProfileActionValue.MoveSearchArea)

                ' Example: the last point is at step 10 and there are moves at steps 5 and 10.
                ' Then step 0 gets a Lower, step 5 gets a Return and a Lower, and step 10 gets
                ' only a Return, because a Lower is skipped when the move sits at the last point's
                ' step.
                If ProfileMoves.Any Then
                    For Each tMoveStep In ProfileMoves ' add return for each move
                        NewProfileActions.Add(New VelmeRel.ThermalProfile.ProfileAction(tMoveStep._Step, ProfileActionValue.ReturnSearchArea))
                        If (tMoveStep._Step < Profile.Points(Profile.Points.Count - 1)._Step) Then ' only add lower if move step is not at end of profile
                            NewProfileActions.Add(New VelmeRel.ThermalProfile.ProfileAction(tMoveStep._Step, ProfileActionValue.LowerSearchArea, New VelmeRel.Utility.Single_w_unit(LowerDistance.ToString())))
                        End If
                    Next

                    ' Output is created only when moves exist. With no moves, the input Profile is
                    ' returned as is, and the new action list with its step-0 Lower is discarded.
                    Output = New InputProfile(Profile)
                    ' LastStep is the largest step among Output's points. It is used when Output's
                    ' action list holds no Return action.
                    Dim LastStep As Integer = Output.Points.Max(Function(x) x._Step)

                    ' add return if it doesn't exist
                    If Not (Output.ProfileActions.Where(Function(aProfileAction) aProfileAction.Action = ProfileActionValue.ReturnSearchArea).Any) Then
                        NewProfileActions.Add(New VelmeRel.ThermalProfile.ProfileAction(LastStep, ProfileActionValue.ReturnSearchArea))
                    End If

                    ' Output's actions are replaced by the combined list. Until this assignment,
                    ' Output carries the actions copied from Profile by its constructor.
                    Output.ProfileActions = NewProfileActions

                    Return Output
                Else
                    Return Profile
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The menu item and the status-bar label open the same offset dialog.
    ''' </summary>
    Private Sub tsmiTopHeaterSetpointOffset_Click(sender As System.Object, e As System.EventArgs)
        LaunchTopHeaterSetpointOffsetDialog()
    End Sub

    Private Sub tsslTopHeaterSetpointOffset_Click(sender As System.Object, e As System.EventArgs)
        LaunchTopHeaterSetpointOffsetDialog()
    End Sub

    Private Sub LaunchTopHeaterSetpointOffsetDialog()
        ' Accepts whole degrees Celsius from -25 to 25, and starts from the controller's current
        ' TopHeaterSetpointOffset value.
        Dim NumericalInputDialog As VelmeRel.Controls.INumericalInputDialog = New VelmeRel.Controls.NumericalInputDialog()
        NumericalInputDialog.Minimum = -25
        NumericalInputDialog.Maximum = 25
        NumericalInputDialog.DecimalPlaces = 0
        NumericalInputDialog.Title = "Profile Execution Setting"
        NumericalInputDialog.Label = "Top Heater Setpoint Offset (C)"
        Dim Temperatures As ITemperatureController = DriverMgr.singleton.drv_temperature_controller
        NumericalInputDialog.Value = DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).val
        Dim ButtonResult As DialogResult = NumericalInputDialog.ShowDialog()
        ' On OK the value goes to the controller first and is then stored in UserConfiguration as
        ' a Celsius temperature. Cancel changes neither.
        If (ButtonResult = DialogResult.OK) Then
            DriverMgr.singleton.drv_temperature_controller.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).set(NumericalInputDialog.Value)
            UserConfiguration.Singleton.TopHeaterSetpointOffset = New VelmeRel.Utility.Single_w_temperature(Convert.ToSingle(NumericalInputDialog.Value), VelmeRel.Utility.units.temperature.celsius)
        End If
    End Sub

    Private Sub tsslPowerOutputLimit_Click(sender As System.Object, e As System.EventArgs)
        ' The label's current text picks the dialog: "Controller Parameters..." opens the oven
        ' parameters dialog, and any other text opens the power-limit dialog.
        If (tsslPowerOutputLimit.Text = "Controller Parameters...") Then
            LaunchOvenParametersDialog()
        Else
            LaunchPowerOutputLimitDialog()
        End If
    End Sub

    Private Sub tsslExhaustPower_Click(sender As System.Object, e As System.EventArgs)

        ' In manual mode the cooling control sits horizontally centred just below the manual
        ' profile panel. Otherwise it is centred the same way as the profile loading label.
        If tsmiManualMode.Checked Then
            mfrmCoolingControl.Location = New Point((Me.Width / 2) - (mfrmCoolingControl.Width / 2), myManualProfileControls.Panel.Bottom)
        Else
            mfrmCoolingControl.Location = New Point((Me.Width / 2) - (mfrmCoolingControl.Width / 2), (Me.Height / 2) - (mfrmCoolingControl.Height / 2) - (MenuStrip1.Height / 2) - (6))
        End If
        mfrmCoolingControl.BringToFront()
        mfrmCoolingControl.Visible = True
        mfrmCoolingControl.Refresh()

        TableLayoutPanel1.Refresh()

    End Sub

    ''' <summary>
    ''' For each setting, the dialog either locks it because the loaded profile automates it, or
    ''' starts it from UserConfiguration. On OK, only the unlocked settings are written.
    ''' </summary>
    Private Sub LaunchOvenParametersDialog()
        Dim OvenParametersDialog As OvenParametersDialog = New OvenParametersDialog()

        ' The feedback thermocouple is shown from the configuration but cannot be edited here.
        OvenParametersDialog.OvenParameters.TopHeaterFeedbackThermocoupleEnabled = False
        OvenParametersDialog.OvenParameters.TopHeaterFeedbackThermocouple = UserConfiguration.Singleton.TopHeaterFeedbackThermocouple

        ' When the profile enables the top heater itself, the checkbox is locked and no value is
        ' seeded.
        If (mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Enable_Top_Heater_Per_Profile)) Then
            OvenParametersDialog.OvenParameters.TopHeaterEnabledUserConfigurable = False
        Else
            OvenParametersDialog.OvenParameters.TopHeaterEnabled = UserConfiguration.Singleton.TopHeaterActive
        End If

        If (mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Load_Top_Heater_Feedback_Thermocouple_Offset_Per_Profile)) Then
            OvenParametersDialog.OvenParameters.TopHeaterSetpointOffsetUserConfigurable = False
        Else
            OvenParametersDialog.OvenParameters.TopHeaterSetpointOffset = UserConfiguration.Singleton.TopHeaterSetpointOffset
        End If


        If (mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile)) Then
            OvenParametersDialog.OvenParameters.BottomHeaterPowerOutputLimitUserConfigurable = False
        Else
            OvenParametersDialog.OvenParameters.BottomHeaterPowerOutputLimit = UserConfiguration.Singleton.PowerOutputLimit
        End If

        ' Locking oven performance also locks the custom inner and outer bottom-heater power,
        ' since both are seeded only in the Else branch.
        If (mAutomatedProfileActions.Contains(VelmeRel.ThermalProfile.Utility.AutomatedActionValue.Override_Oven_Balance_Per_Profile)) Then
            OvenParametersDialog.OvenParameters.OvenPerformanceUserConfigurable = False
        Else
            OvenParametersDialog.OvenParameters.OvenPerformance = UserConfiguration.Singleton.OvenPerformance
            OvenParametersDialog.OvenParameters.BottomHeaterInnerOuterCustomMaxPower = New BottomHeaterInnerOuterMaxPower(UserConfiguration.Singleton.BottomInnerHeaterCustomMaxPower, UserConfiguration.Singleton.BottomOuterHeaterCustomMaxPower)

        End If

        Dim ButtonResult As DialogResult = OvenParametersDialog.ShowDialog()

        If (ButtonResult = DialogResult.OK) Then

            Dim Temperatures As ITemperatureController = DriverMgr.singleton.drv_temperature_controller

            ' Each applied setting is written to UserConfiguration first, then pushed from there
            ' to the controller, then logged. The controller therefore always receives the stored
            ' value.
            If OvenParametersDialog.OvenParameters.TopHeaterEnabledUserConfigurable Then

                UserConfiguration.Singleton.TopHeaterActive = OvenParametersDialog.OvenParameters.TopHeaterEnabled
                Temperatures.global_properties(ITemperatureController.PropertyName.TopHeaterEnabled).set(UserConfiguration.Singleton.TopHeaterActive)
                LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'TopHeaterEnabled' to " & UserConfiguration.Singleton.TopHeaterActive.ToString().ToUpper() & " per user changes")

            End If

            If OvenParametersDialog.OvenParameters.TopHeaterSetpointOffsetUserConfigurable Then
                UserConfiguration.Singleton.TopHeaterSetpointOffset = OvenParametersDialog.OvenParameters.TopHeaterSetpointOffset
                ' The controller takes a whole-number Celsius offset, so the configured
                ' temperature is converted to Celsius and then to Integer before it is sent.
                Dim OffsetInCelsius As Integer = CType(UserConfiguration.Singleton.TopHeaterSetpointOffset.val_as(VelmeRel.Utility.units.temperature.celsius), Integer)
                Temperatures.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).set(OffsetInCelsius)
                LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'TopHeaterSetpointOffset' to " & OffsetInCelsius & "C per user changes")
            End If

            If (OvenParametersDialog.OvenParameters.BottomHeaterPowerOutputLimitUserConfigurable) Then
                UserConfiguration.Singleton.PowerOutputLimit = OvenParametersDialog.OvenParameters.BottomHeaterPowerOutputLimit
                Temperatures.OutputLimit = UserConfiguration.Singleton.PowerOutputLimit
                LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'OutputLimit' to " & UserConfiguration.Singleton.PowerOutputLimit & "% per user changes")

            End If

            If (OvenParametersDialog.OvenParameters.OvenPerformanceUserConfigurable) Then

                UserConfiguration.Singleton.OvenPerformance = OvenParametersDialog.OvenParameters.OvenPerformance

                Dim HeaterInnerMaxPower As Integer
                Dim HeaterOuterMaxPower As Integer

                ' Custom performance uses the dialog's inner and outer power and stores them.
                ' Every other performance value looks up its fixed pair in
                ' PredefinedBottomHeaterInnerOuterMaxPower.
                If (OvenParametersDialog.OvenParameters.OvenPerformance = AXP2OvenPerformanceValue.Custom) Then
                    UserConfiguration.Singleton.BottomInnerHeaterCustomMaxPower = OvenParametersDialog.OvenParameters.BottomHeaterInnerOuterCustomMaxPower.Inner
                    UserConfiguration.Singleton.BottomOuterHeaterCustomMaxPower = OvenParametersDialog.OvenParameters.BottomHeaterInnerOuterCustomMaxPower.Outer
                    HeaterInnerMaxPower = UserConfiguration.Singleton.BottomInnerHeaterCustomMaxPower
                    HeaterOuterMaxPower = UserConfiguration.Singleton.BottomOuterHeaterCustomMaxPower
                Else
                    Dim InnerOuterMaxPower As BottomHeaterInnerOuterMaxPower = PredefinedBottomHeaterInnerOuterMaxPower(UserConfiguration.Singleton.OvenPerformance)

                    HeaterInnerMaxPower = InnerOuterMaxPower.Inner
                    HeaterOuterMaxPower = InnerOuterMaxPower.Outer
                End If

                ' Both power limits go to the controller whether they came from the custom values
                ' or from the predefined table.
                Temperatures.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).set(HeaterInnerMaxPower)
                LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'BottomInnerHeaterMaxPower' to " & HeaterInnerMaxPower & "% per user changes")

                Temperatures.global_properties(ITemperatureController.PropertyName.BottomOuterHeaterMaxPower).set(HeaterOuterMaxPower)
                LogFile.info("SurfaceMeasurement", "Setting Temperature Controller 'BottomOuterHeaterMaxPower' to " & HeaterOuterMaxPower & "% per user changes")
            End If
        End If
    End Sub

    Private Sub LaunchPowerOutputLimitDialog()
        Dim NumericalInputDialog As VelmeRel.Controls.INumericalInputDialog = New VelmeRel.Controls.NumericalInputDialog()
        ' Accepts whole percentages from 0 to 100, starting from the controller's current output
        ' limit.
        NumericalInputDialog.Minimum = 0
        NumericalInputDialog.Maximum = 100
        NumericalInputDialog.DecimalPlaces = 0
        NumericalInputDialog.Title = "Profile Execution Setting"
        NumericalInputDialog.Label = "Power Output Limit (%)"
        Dim Temperatures As ITemperatureController = DriverMgr.singleton.drv_temperature_controller
        NumericalInputDialog.Value = Temperatures.OutputLimit
        Dim ButtonResult As DialogResult = NumericalInputDialog.ShowDialog()
        If (ButtonResult = DialogResult.OK) Then
            ' On OK the limit is stored, pushed to the controller and shown with a "%" suffix.
            ' Cancel leaves all three unchanged.
            UserConfiguration.Singleton.PowerOutputLimit = Convert.ToInt32(NumericalInputDialog.Value)
            Temperatures.OutputLimit = UserConfiguration.Singleton.PowerOutputLimit
            tsslPowerOutputLimit.Text = "Power Output Limit: " & UserConfiguration.Singleton.PowerOutputLimit & "%"
        End If
    End Sub

    Private Sub myManualProfileControls_StartProfiling(ByVal sender As Object)

        ' The manual setpoint is handed over before StartProfile runs.
        ThermalProfiler.singleton.manual_setpoint = myManualProfileControls.Setpoint
        StartProfile()

    End Sub

    Private Sub myManualProfileControls_StopProfiling(ByVal sender As Object)

        ThermalProfiler.singleton.stop()

    End Sub

    Private Sub myManualProfileControls_SetpointChanged(sender As Object, Setpoint As VelmeRel.Utility.Single_w_temperature)

        ' The setpoint is read from the control's Setpoint property, not from the event argument.
        ThermalProfiler.singleton.manual_setpoint = myManualProfileControls.Setpoint

    End Sub

    Private Sub myManualProfileControls_AcquisitionRequested(ByVal sender As Object)

        ' Starts a manual measurement at once. The next two handlers queue an acquisition for the
        ' setpoint or cancel a queued one.
        ThermalProfiler.singleton.InitManualMeasurement()

    End Sub

    Private Sub myManualProfileControls_QueueAcquisitionAtSetpoint(ByVal sender As Object)

        ThermalProfiler.singleton.QueueAcquisition()

    End Sub

    Private Sub myManualProfileControls_CancelQueuedAcquisitionAtSetpoint(ByVal sender As Object)

        ThermalProfiler.singleton.ClearQueuedAcquisition()

    End Sub

    Private Sub mOutputWriter_RoiOutputSaveComplete(sender As Object, e As OutputWriter.RoiOutputSaveCompleteEventArgs)
        If Me.Visible Then
            If e.Output.Config.GetType IsNot GetType(OutputConfigRecipeReport) AndAlso
                (e.Output.Config.GetType Is GetType(OutputConfigAkxDisp) And
                RecipeProcessor.singleton.OutputConfigZenvetraDispAddedByEngine) Then

            End If
        End If
    End Sub

    ''' <summary>
    ''' A plain exception type that carries only a message.
    ''' </summary>
    Public Class UnsupportedRecipeException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

    End Class

    ''' <summary>
    ''' An immutable pairing of a point with a non-empty name. Both values are fixed at construction
    ''' and exposed read-only.
    ''' </summary>
    Private Class LocationAndName
        Private mLocation As PointF
        Private mName As String

        Public Sub New(Location As PointF, Name As String)
            ' Both null and empty names are rejected with ArgumentNullException, so Name is never
            ' empty once an instance exists.
            If String.IsNullOrEmpty(Name) Then
                Throw New ArgumentNullException("Name cannot be null.")
            Else
                mLocation = Location
                mName = Name
            End If
        End Sub

        Public ReadOnly Property Location As PointF
            Get
                Return mLocation
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property
    End Class

#End Region

End Class
