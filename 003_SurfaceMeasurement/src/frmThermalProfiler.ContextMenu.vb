' Drives the profiler form's right-click menu, together with tab teardown and an image-capture
' recipe builder. The Opening handler sets each item's text, visibility and enabled state from the
' control that raised the menu, whether profiles are loaded, and the shared profiler's run state.
' The click handlers then act on those settings: loading a profile, starting or stopping a run, or
' saving either the graph image or the output table. Saving the table goes through
' ExportProfileView, which adjusts the default export view to the active thermocouples and to the
' equipment and heater type. clear_tabs detaches and disposes the per-tab image viewers before
' clearing the tab control, and DicRecipe builds an on-demand recipe that writes full-field TIFF
' images.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Velmerel.StudioControls.CameraView
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.DFP
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports VelmeRel.Recipe.RecipeType
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility
Imports VelmeRel.Utility.Controls.ImageControls
Imports Atalasoft.dotImage.Lib
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Col
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Graphing.OpenGL
Imports ZedGraph

Partial Public Class frmThermalProfiler
    Inherits Form

    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ContextMenuVisible = True
        Load2ToolStripMenuItem.Enabled = (mRecipe Is Nothing)
        ' The Save item's text and enabled state are set only here for the graph and below for the
        ' grid, so the menu can save whichever view was right-clicked.
        If ContextMenuStrip1.SourceControl Is ZedGraphControl1 Then
            ShowLegendToolStripMenuItem.Visible = True
            SaveToolStripMenuItem.Text = "Save Graph..."
            ' The graph can be saved once either an input or an output profile exists, but the
            ' table needs an output profile.
            SaveToolStripMenuItem.Enabled = ((myLoadedInputProfile IsNot Nothing) Or (myOutputProfile IsNot Nothing))
        Else
            ShowLegendToolStripMenuItem.Visible = False
        End If

        If ContextMenuStrip1.SourceControl Is mDataGridView Then
            SaveToolStripMenuItem.Text = "Save Table..."
            SaveToolStripMenuItem.Enabled = (myOutputProfile IsNot Nothing)
            AutoScrollToolStripMenuItem.Visible = True
        Else
            AutoScrollToolStripMenuItem.Visible = False
        End If

        ' This block runs after the per-control settings so it overrides them: while a run is
        ' active, neither loading nor saving is offered from the menu.
        If ThermalProfiler.singleton.IsRunning Then
            Load2ToolStripMenuItem.Enabled = False
            SaveToolStripMenuItem.Enabled = False
            Select Case ThermalProfiler.singleton.state
                Case ThermalProfiler.State_t.Thermal_Running
                    PauseResumeToolStripMenuItem.Text = "Pause"
                Case ThermalProfiler.State_t.Thermal_Paused
                    PauseResumeToolStripMenuItem.Text = "Resume"
                ' An aborting run cannot be paused or resumed, so the item is disabled and its
                ' text left as it was.
                Case ThermalProfiler.State_t.Thermal_Abort
                    PauseResumeToolStripMenuItem.Enabled = False
            End Select
            StartStopToolStripMenuItem.Text = "Stop"
        Else
            Load2ToolStripMenuItem.Enabled = True
            PauseResumeToolStripMenuItem.Text = "Pause"
            PauseResumeToolStripMenuItem.Enabled = False
            StartStopToolStripMenuItem.Text = "Start"
        End If
        ' The check mark mirrors whether the splitter's second panel, the gauges table, is
        ' currently shown.
        tsmiShowProfileGaugesTable.Checked = Not mSplcDataGridViews.Panel2Collapsed
    End Sub

    Private Sub Load2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Load2ToolStripMenuItem.Click
        ' A null or whitespace path is treated as a cancelled dialog, and nothing is loaded.
        Dim path = LaunchLoadDialog(String.Empty, UserConfiguration.Singleton.OpenProfilePath, "")
        If Not String.IsNullOrWhiteSpace(path) Then
            If LoadProfile(path) Then
                ' The remembered folder changes only when LoadProfile reports success, so a failed
                ' load leaves the default folder where it was.
                UserConfiguration.Singleton.OpenProfilePath = System.IO.Path.GetDirectoryName(path)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The action is chosen from the item's current text, which the Opening handler set from the
    ''' run state. Flipping the text right away means the next click does the opposite.
    ''' </summary>
    Private Sub StartStopToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartStopToolStripMenuItem.Click
        Dim t = DirectCast(sender, ToolStripMenuItem)
        Select Case t.Text
            Case "Start"
                StartProfile()
                t.Text = "Stop"
            Case "Stop"
                ThermalProfiler.singleton.stop()
                t.Text = "Start"
        End Select
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' SourceControl identifies the control that was right-clicked. The graph saves an image,
        ' and any other source saves the output table.
        If DirectCast(SaveToolStripMenuItem.Owner, ContextMenuStrip).SourceControl Is ZedGraphControl1 Then
            ' The suggested file name is the current test id followed by " Output Profile", in the
            ' recipe processor's actual save folder.
            Dim path = LaunchGraphSaveDialog(RecipeProcessor.singleton().SavePathActual, UserConfiguration.Singleton.Metadata.TestId & " Output Profile")
            If Not String.IsNullOrWhiteSpace(path) Then
                SaveProfileGraphImage(path)
            End If
        Else
            Dim path = LaunchSaveOutputProfileDialog(RecipeProcessor.singleton().SavePathActual, UserConfiguration.Singleton.Metadata.TestId & " Output Profile")
            If Not String.IsNullOrWhiteSpace(path) Then
                Try
                    ' Export failures are caught and shown with the full exception text instead of
                    ' being thrown to the menu event.
                    myOutputProfile.Export(path, ExportProfileView())
                Catch ex As Exception
                    MessageBox.Show("Could Not export " & ex.ToString)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts from the output profile's default view and changes only visibility, names, precision
    ''' and static values, so myOutputProfile must already exist.
    ''' </summary>
    Private Function ExportProfileView() As OutputProfileExportView
        Dim ReturnValue As OutputProfileExportView = myOutputProfile.getDefaultExportView()

        ' ensure accurate view of active thermocouples when exporting - tcs may have been 
        ' activated via recipe after the startup configs were written
        ReturnValue.TCDeltaT.ActiveThermocouples.AddRange(UserConfiguration.Singleton.ActiveThermocouple)

        ' Position is exported only when the grid has a position column and PositionAvailable is
        ' set.
        If ReturnValue.Position IsNot Nothing Then
            If mDataGridView.Columns.Contains("colPosition") Then
                ReturnValue.Position.Visible = PositionAvailable
            Else
                ReturnValue.Position.Visible = False
            End If
        End If

        ' Inactive user thermocouples are exported with the fixed text "off". For example, with
        ' tc_count_user = 4 and active {0, 2}, channels 1 and 3 are written as "off".
        For tc As Integer = 0 To DriverMgr.singleton.drv_temperature_controller().tc_count_user - 1
            If Not UserConfiguration.Singleton.ActiveThermocouple.Contains(tc) Then
                ReturnValue.Process(tc).StaticValue = "off"
            End If
        Next

        ' Temperature differences are exported as whole numbers.
        ReturnValue.TCDeltaT.Precision = 0

        Select Case AnalysisEngine.singleton().Equipment
            ' On Dic equipment, the channels past the user count are hidden. If the grid has a
            ' frame temperature column, the last channel is shown again under that name. For
            ' example, with tc_count_user = 8 and tc_count = 10, channels 8 and 9 are hidden, then
            ' channel 9 reappears as "Frame Temperature".
            Case AnalysisEngine.Equipment_t.Dic
                ' No Temperature controller for these types of Equipment
                For tc As Integer = DriverMgr.singleton.drv_temperature_controller.tc_count_user To DriverMgr.singleton.drv_temperature_controller.tc_count - 1
                    ReturnValue.Process(tc).Visible = False
                Next
                If mDataGridView.Columns.Contains("colFrameTemperature") Then
                    ReturnValue.Process(DriverMgr.singleton.drv_temperature_controller.tc_count - 1).Name = "Frame Temperature"
                    ReturnValue.Process(DriverMgr.singleton.drv_temperature_controller.tc_count - 1).Visible = True
                End If
            Case Else
                ' For all other equipment, the branch is chosen by BasePlatform, not by Equipment.
                Select Case AnalysisEngine.singleton.BasePlatform
                    Case AnalysisEngine.Equipment_t.ShadowMoire,
                         AnalysisEngine.Equipment_t.SMOT,
                         AnalysisEngine.Equipment_t.Tomcat
                        Select Case Globals.Singleton.ThermalSource
                            Case AnalysisEngine.ThermalSource_t.Ceramic_Heaters
                                Dim ModuleIndex As Integer = 0
                                ' Power outputs are named in the order of the controller's
                                ' power_out_names. Output 3 is hidden here, and on Tomcat outputs
                                ' 11 and 14 are hidden as well.
                                For Each powerOutput As String In DriverMgr.singleton.drv_temperature_controller.power_out_names
                                    ReturnValue.PowerOut(ModuleIndex).Name = powerOutput
                                    If ModuleIndex = 3 Then ReturnValue.PowerOut(ModuleIndex).Visible = False
                                    Select Case AnalysisEngine.singleton.BasePlatform
                                        Case AnalysisEngine.Equipment_t.Tomcat
                                            If ModuleIndex = 11 OrElse ModuleIndex = 14 Then ReturnValue.PowerOut(ModuleIndex).Visible = False
                                    End Select
                                    ModuleIndex += 1
                                Next
                                ' With ceramic heaters, the top and bottom heater settings are
                                ' exported too, their names tagged with " (GUI)" or " % (GUI)".
                                ReturnValue.TopHeaterEnabled.Visible = True
                                ReturnValue.TopHeaterEnabled.Name &= " (GUI)"
                                ReturnValue.TopHeaterFeedbackTC.Visible = True
                                ReturnValue.TopHeaterSetpointOffset.Visible = True
                                ReturnValue.TopHeaterSetpointOffset.Name &= " % (GUI)"
                                ReturnValue.BottomHeaterInnerMaxPower.Visible = True
                                ReturnValue.BottomHeaterInnerMaxPower.Name &= " % (GUI)"
                                ReturnValue.BottomHeaterOuterMaxPower.Visible = True
                                ReturnValue.BottomHeaterOuterMaxPower.Name &= " % (GUI)"
                                ReturnValue.BottomHeaterPowerOutputLimit.Visible = True
                                ReturnValue.BottomHeaterPowerOutputLimit.Name &= " % (GUI)"
                            ' With an X-ray source, every power output the controller names is
                            ' hidden.
                            Case AnalysisEngine.ThermalSource_t.Xray
                                For PowerOutIndex As Integer = 0 To DriverMgr.singleton.drv_temperature_controller.power_out_names.Count - 1
                                    ReturnValue.PowerOut(PowerOutIndex).Visible = False
                                Next
                        End Select
                    Case AnalysisEngine.Equipment_t.LSS
                        Dim ModuleIndex As Integer = 0
                        For Each powerOutput As String In DriverMgr.singleton.drv_temperature_controller.power_out_names
                            ReturnValue.PowerOut(ModuleIndex).Name = powerOutput
                            ' On LSS, an output is exported only if its index is in
                            ' PowerOutIndicies, regardless of its name.
                            ReturnValue.PowerOut(ModuleIndex).Visible = PowerOutIndicies.Contains(ModuleIndex)
                            ModuleIndex += 1
                        Next
                        ' The power output limit column is exported only when the grid actually
                        ' shows it.
                        If (mDataGridView.Columns.Contains("colPOL")) Then
                            ReturnValue.BottomHeaterPowerOutputLimit.Name = "Power Output Limit % (GUI)"
                            ReturnValue.BottomHeaterPowerOutputLimit.Visible = True
                        End If
                    Case Else
                        If (mDataGridView.Columns.Contains("colPOL")) Then
                            ReturnValue.BottomHeaterPowerOutputLimit.Name = "Power Output Limit % (GUI)"
                            ReturnValue.BottomHeaterPowerOutputLimit.Visible = True
                        End If
                End Select
        End Select

        ' A final pass hides any power output whose name still starts with the generic "Power Out"
        ' plus one or two digits and " (%)", for example "Power Out 7 (%)". It runs after the
        ' renaming above, so outputs given real names are unaffected, while generically named ones
        ' are hidden even where an earlier step made them visible.
        Dim ModuleIndexRegEx As New Regex("^Power Out \d{1,2} \(\%\)")
        For PowerOutIndex As Integer = 0 To ReturnValue.PowerOut.Count - 1
            If ModuleIndexRegEx.IsMatch(ReturnValue.PowerOut(PowerOutIndex).Name) Then ReturnValue.PowerOut(PowerOutIndex).Visible = False
        Next
        Return ReturnValue
    End Function

    Private Sub clear_tabs()
        For Each C As Control In TabControl1.TabPages
            Dim DisplacementPhaseTabsControl As TabControl
            Dim TempTab As TabPage
            Dim annvwrDisplacement As AnnotateViewer
            ' index is never assigned explicitly, so it starts at 0 and rises by one per top-level
            ' tab. Nested controls are therefore looked up by the tab's position, for example
            ' "tabDisplacementAndPhase0" on the first tab.
            Dim index As Integer
            DisplacementPhaseTabsControl = GetControlByName(C, "tabDisplacementAndPhase" & index.ToString)
            If DisplacementPhaseTabsControl IsNot Nothing Then
                ' Handlers are detached before the viewers are disposed, so disposed controls no
                ' longer raise events into this form.
                RemoveHandler DisplacementPhaseTabsControl.SelectedIndexChanged, AddressOf tabDisplacementAndPhase_SelectedIndexChanged
                TempTab = DisplacementPhaseTabsControl.TabPages("tabpageDisplacement" & index.ToString)
                If TempTab IsNot Nothing Then
                    annvwrDisplacement = GetControlByName(TempTab, "annvwrDisplacement" & index.ToString)
                    If annvwrDisplacement IsNot Nothing Then
                        RemoveHandler annvwrDisplacement.MouseDown, AddressOf Me.ImageWindow_MouseDown
                        TempTab.Controls.Remove(annvwrDisplacement)
                        annvwrDisplacement.Dispose()
                    End If
                End If
                TempTab = DisplacementPhaseTabsControl.TabPages("tabpagePhase" & index.ToString)

                If TempTab IsNot Nothing Then
                    annvwrDisplacement = GetControlByName(TempTab, "annvwrPhase" & index.ToString)
                    If annvwrDisplacement IsNot Nothing Then
                        TempTab.Controls.Remove(annvwrDisplacement)
                        annvwrDisplacement.Dispose()
                    End If
                End If


                DisplacementPhaseTabsControl.TabPages.Clear()
                DisplacementPhaseTabsControl = Nothing

            End If
            index += 1
            ' Pending UI messages are processed between tabs while the viewers are torn down.
            Application.DoEvents()
        Next
        ' ClearingTabs is true only while the pages are cleared, so tab-change handlers can tell a
        ' teardown from a user selection.
        ClearingTabs = True
        TabControl1.TabPages.Clear()
        ClearingTabs = False
        ' Remove Hisistorical tab if it is enabled
        If tabpageHistorical IsNot Nothing AndAlso tabRecipeCameraView IsNot Nothing Then
            ' The shared ROIViewer is taken off the historical tab before that tab is removed, so
            ' it is not tied to a page that has left the view.
            tabpageHistorical.Controls.Remove(Globals.Singleton.ROIViewer)
            If tabRecipeCameraView.TabPages.Contains(tabpageHistorical) Then
                tabRecipeCameraView.TabPages.Remove(tabpageHistorical)
            End If
        End If
        ' -1 marks that no tab has been selected since the clear.
        LastSelectedTabIndex = -1

        ' The working result recipe's data is released along with the tabs that displayed it.
        If WorkingresultRecipe IsNot Nothing Then
            WorkingresultRecipe.UnloadData()
        End If
    End Sub

    Private Function DicRecipe(ByVal InputProfile As InputProfile) As akx_recipe
        Dim ana As New AnalysisRecipe()
        Dim fullFieldRoi As New ROI("FullField")
        ana.Children.Add(fullFieldRoi)
        Dim outImage As New OutputConfigIntensityImages()
        outImage.ZeroBasedFilename = True
        outImage.MaxSuffix = 1
        Dim prefixlist As New List(Of String)
        ' Each camera group adds its prefix twice. LeftRightFrontBack therefore gives four
        ' entries: LeftRight, LeftRight, FrontBack, FrontBack.
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRight Or DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
            prefixlist.Add("LeftRight")
            prefixlist.Add("LeftRight")

        End If
        If DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.FrontBack Or DriverMgr.singleton.drv_camera.DICCameraGroup = ICameraDriver.DICCameraGroupEnum.LeftRightFrontBack Then
            prefixlist.Add("FrontBack")
            prefixlist.Add("FrontBack")

        End If
        outImage.FilenamePrefix = prefixlist
        ' Images are written as TIFF for the single full-field region added above.
        outImage.ImageFormat = Imaging.ImageFormat.Tiff
        ana.LocalOutputConfig.Add(outImage)

        Dim local_recipe As New akx_recipe()
        local_recipe.OnDemand = ana

        ' Without an input profile, the recipe carries only the on-demand analysis and no imported
        ' profile.
        If Not InputProfile Is Nothing Then
            local_recipe.ImportProfile(InputProfile, ana)
        End If
        Return local_recipe
    End Function
End Class
