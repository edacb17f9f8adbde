' Drives the acquisition tabs of the thermal profiler form. Choosing a tab, either directly or by
' left-clicking a point on the temperature curve while the profiler is not running, highlights
' that graph point, can release the previously shown acquisition's data, and moves the shared
' output controls onto the chosen page. LastSelectedTabIndex carries state between selections so
' the next change knows which page to empty and which acquisition to unload. LTS and ITS equipment
' show the acquisition's first child ROI through ShowDicResult, while other equipment pick a named
' ROI among the descendants and fill the phase, displacement and historical camera views from its
' outputs. Menu handlers for the about box, manual, options and thermocouple monitor follow, along
' with re-centring the cooling-control window after maximize or restore.
Imports System.Windows.Forms
Imports VelmeRel.Utility
Imports VelmeRel.Algorithms
Imports System.Drawing
Imports VelmeRel.Engine
Imports System.Math
Imports VelmeRel.ThermalProfile
Imports ZedGraph
Imports Label = System.Windows.Forms.Label
Imports VelmeRel.Recipe
Imports VelmeRel.Controls
Imports VelmeRel.DFP
Imports VelmeRel.Graphing.ZedGraph
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.Utility.Lib
Imports VelmeRel.ThermalProfile.library
Imports VelmeRel.Engine.Advanced
Imports VelmeRel.Utility.IO
Imports VelmeRel.Recipe.libRecipe
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.MotionSystems
Imports System.Collections.Generic
Imports Velmerel.StudioControls
Imports Atalasoft.Imaging
Imports Atalasoft.Annotate.UI

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region "Private Variables"


#End Region

#Region "Supporting functions"

    ''' <summary>
    ''' Matches outputs by exact config type, so subclasses of the config types never match. Phase
    ''' is shown by adding or removing a whole tab page, whereas displacement keeps its page and
    ''' swaps its viewer for a "not available" placeholder.
    ''' </summary>
    Private Sub ShowPhaseAndDisplacement(ByRef anROI As ROI)
        Dim PhaseDisplays As IEnumerable(Of Output) = From C In anROI.Outputs Where (C.Config.GetType() Is GetType(OutputConfigPhaseImage))
        ' Exactly one matching output with an image is required; zero matches, or two or more,
        ' take the Else branch and hide the phase tab.
        If PhaseDisplays.Count = 1 AndAlso PhaseDisplays(0).Image IsNot Nothing Then
            With PhaseDisplays(0).Image
                ' Locking the source bitmap while converting it serializes the copy with any other
                ' code that locks the same bitmap.
                SyncLock PhaseDisplays(0).Image
                    Me.PhaseDisplay.Image = AtalaImage.FromBitmap(PhaseDisplays(0).Image)
                End SyncLock
            End With
            If Not Me.tabOutputs.TabPages.Contains(Me.PhaseTabPage) Then
                ' Inserting at index 0 makes Phase the first output tab whenever it is present.
                Me.tabOutputs.TabPages.Insert(0, Me.PhaseTabPage)
            End If
        Else
            If Me.tabOutputs.TabPages.Contains(Me.PhaseTabPage) Then
                Me.tabOutputs.TabPages.Remove(Me.PhaseTabPage)
            End If
        End If
        Dim DisplacementDisplays As IEnumerable(Of Output) = From C In anROI.Outputs Where (C.Config.GetType() Is GetType(OutputConfigSurfaceGraph))
        If DisplacementDisplays.Count = 1 AndAlso DisplacementDisplays(0).Image IsNot Nothing Then
            With DisplacementDisplays(0).Image
                SyncLock DisplacementDisplays(0).Image
                    Me.DisplacementDisplay.Image = AtalaImage.FromBitmap(DisplacementDisplays(0).Image)
                End SyncLock
            End With
            Me.DisplacementDisplay.Visible = True
            Me.DisplacementNotAvailable.Visible = False
        Else
            Me.DisplacementDisplay.Visible = False
            Me.DisplacementNotAvailable.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps the nested tab controls on every acquisition page on the same sub-tab. Each page is
    ''' expected to hold a control named tabDisplacementAndPhase0, tabDisplacementAndPhase1 and so
    ''' on, numbered in page order, because i starts at 0 and advances once per page.
    ''' </summary>
    Private Sub tabDisplacementAndPhase_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim newIndex As Integer = CType(sender, TabControl).SelectedIndex
        Dim i As Integer
        For Each tabpage As TabPage In TabControl1.TabPages
            DirectCast(Misc.GetControlByName(tabpage, "tabDisplacementAndPhase" + (i).ToString), TabControl).SelectedIndex = newIndex
            i += 1
        Next
    End Sub


    ''' <summary>
    ''' Lets a click on the graph pick an acquisition. Point i of the temperature curve is taken to
    ''' belong to tab i. No return value is ever set, so it returns False and ZedGraph carries on
    ''' with its own mouse handling.
    ''' </summary>
    Private Function ZedGraphControl1_MouseDownEvent(ByVal zgControl As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        If ThermalProfiler.singleton.IsRunning = False Then
            'Its an interactive graph so assume the control is ZedGraphControl1
            Dim mousePt As New PointF(e.X, e.Y)
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Left
                    Dim CurveOfInterest As LineItem
                    CurveOfInterest = CType(myPane.CurveList(ProfileActionValue.Temperature.ToString), LineItem)
                    Dim curve As CurveItem
                    Dim foundIndex As Integer
                    If myPane.FindNearestPoint(mousePt, CurveOfInterest, curve, foundIndex) Then
                        ' Only accepts hits on curves plotted against the primary Y axis whose
                        ' index maps to an existing tab. For example, with 5 curve points but 3
                        ' tabs, clicking point 4 changes nothing.
                        If TypeOf curve.Points Is PointPairList AndAlso curve.YAxisIndex = 0 AndAlso TabControl1.TabPages.Count > foundIndex Then
                            TabControl1.SelectedIndex = foundIndex
                        End If
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Central handler for showing one acquisition. Steps run in order: highlight the point, return
    ''' early for tabs without data, strip the shared controls from the old page, unload the old
    ''' acquisition, and then load the new one.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Ignores the selection changes fired while the tabs are being cleared in bulk.
        If Me.ClearingTabs Then Exit Sub
        If TabControl1.SelectedIndex < 0 Or TabControl1.TabCount < 1 Then
            ' Resetting to -1 stops the next selection from clearing or unloading a page that no
            ' longer exists.
            LastSelectedTabIndex = -1
            Exit Sub
        End If

        HighlightMeasurementPoint(TabControl1.SelectedIndex)

        ' The tab index is zero-based and AcquisitionCounter is a count. With a counter of 3, tabs
        ' 0 to 2 have data, and selecting tab 3 gives 3+1 > 3, so the page stays empty.
        If TabControl1.SelectedIndex + 1 > AcquisitionCounter Then
            ' If this program is running to get recipe parameters, show nothing for data
            If (TabControl1.TabCount > 1) _
            AndAlso LastSelectedTabIndex > -1 Then
                ' Clears the previous page, which also detaches tabOutputs or a message label left
                ' there.
                TabControl1.TabPages(LastSelectedTabIndex).Controls.Clear()
            End If
            LastSelectedTabIndex = TabControl1.SelectedIndex
            Exit Sub
        End If


        ' tabOutputs is a single control moved from page to page. The first page holding exactly
        ' one control is taken to be its current host, and that control is removed.
        If LastSelectedTabIndex > -1 Then
            For Each aTabPage As TabPage In TabControl1.TabPages
                If aTabPage.Controls.Count = 1 Then
                    aTabPage.Controls.RemoveAt(0)
                    Exit For
                End If
            Next
        End If

        ' Releases the previous acquisition's cached data before the new one is touched. Both
        ' checks are needed because -1 means there is no previous selection.
        If WorkingresultRecipe IsNot Nothing AndAlso LastSelectedTabIndex > -1 Then
            LogFile.info("SurfaceMeasurement-TabControl1_SelectedIndexChanged place 2", "Unloading data for ProfileAcq recipe (" & LastSelectedTabIndex & ")...")
            WorkingresultRecipe.ProfileAcq(LastSelectedTabIndex).UnloadData(True)
            LogFile.info("SurfaceMeasurement-TabControl1_SelectedIndexChanged place 2", "Unloading data for ProfileAcq recipe (" & LastSelectedTabIndex & ")...done")
        End If
        ' Recorded before loading, so the early exits below still leave this tab as the one to
        ' clean up next time.
        LastSelectedTabIndex = TabControl1.SelectedIndex

        Dim selectedroi As ROI
        Dim sourceDisplays As IEnumerable(Of Output)
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.LTS _
            , AnalysisEngine.Equipment_t.ITS
                selectedroi = CType(WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex).Children(0), ROI)
                Try
                    ' The value is read only to test whether cached source data exists. A
                    ' CachedDataNotFoundException puts a filling label on the page in place of the
                    ' outputs.
                    Dim SoiurceData = selectedroi.Data
                Catch ex As CachedDataNotFoundException
                    Dim SourceDataNotFoundLabel As New Label
                    SourceDataNotFoundLabel.Text = "Source data not found"
                    SourceDataNotFoundLabel.Dock = DockStyle.Fill
                    SourceDataNotFoundLabel.TextAlign = ContentAlignment.MiddleCenter
                    TabControl1.TabPages(TabControl1.SelectedIndex).Controls.Add(SourceDataNotFoundLabel)
                    Exit Sub
                End Try
                ShowDicResult(selectedroi)
                TabControl1.TabPages(TabControl1.SelectedIndex).Controls.Add(tabOutputs)
            Case Else
                ' For other equipment, only objects whose type is exactly ROI count as parts.
                Dim descendantROIs As List(Of AnalysisRecipeBase) = WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex).Descendants
                If descendantROIs.Where(Function(x) x.GetType() Is GetType(ROI)).Count = 0 Then
                    Dim localNoPartsFoundLabel As New Label
                    localNoPartsFoundLabel.Text = "No Parts Found"
                    localNoPartsFoundLabel.Dock = DockStyle.Fill
                    localNoPartsFoundLabel.TextAlign = ContentAlignment.MiddleCenter
                    TabControl1.TabPages(TabControl1.SelectedIndex).Controls.Add(localNoPartsFoundLabel)
                    ' With no parts, the historical view loses its recipe overlay. It shows the
                    ' brightness of a saved search-area phase file if one exists, otherwise a
                    ' black 8-bit grayscale frame at camera resolution.
                    HistoricalCameraView.SetRecipe(Nothing, False)
                    Dim SearchAreaDisplay As Output = WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex).Outputs.Where(Function(x) x.Config.GetType Is GetType(OutputConfigAkxPhase) And x.Config.Name = "SearchArea").FirstOrDefault
                    If SearchAreaDisplay IsNot Nothing AndAlso System.IO.File.Exists(SearchAreaDisplay.SavedFilename) Then
                        Dim phase As New akx_phase(SearchAreaDisplay.SavedFilename)
                        Me.HistoricalCameraView.Image = AtalaImage.FromBitmap(phase.brightness.make_camera_bitmap)
                    Else
                        Me.HistoricalCameraView.Image = New Atalasoft.Imaging.AtalaImage(DriverMgr.singleton.drv_camera.resolution.Width, DriverMgr.singleton.drv_camera.resolution.Height, Atalasoft.Imaging.PixelFormat.Pixel8bppGrayscale, Color.Black)
                    End If
                    Exit Sub
                End If
                ' Prefers the ROI whose name matches mSelectedROI under SameAlphaNumeric, so the
                ' same part stays selected when moving between acquisitions. Otherwise it falls
                ' back to the first ROI and remembers that name. First cannot throw here because
                ' at least one ROI was counted above.
                selectedroi = CType(WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex).Descendants.Where(Function(x) x.GetType() Is GetType(ROI) AndAlso SameAlphaNumeric(x.FullNameWithinRecipe, mSelectedROI)).FirstOrDefault, ROI)
                If selectedroi Is Nothing Then
                    selectedroi = CType(WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex).Descendants.Where(Function(x) x.GetType() Is GetType(ROI)).First, ROI)
                    mSelectedROI = selectedroi.FullNameWithinRecipe
                End If
                Try
                    Dim SoiurceData = selectedroi.Data
                Catch ex As CachedDataNotFoundException
                    Dim SourceDataNotFoundLabel As New Label
                    SourceDataNotFoundLabel.Text = "Source data not found"
                    SourceDataNotFoundLabel.Dock = DockStyle.Fill
                    SourceDataNotFoundLabel.TextAlign = ContentAlignment.MiddleCenter
                    TabControl1.TabPages(TabControl1.SelectedIndex).Controls.Add(SourceDataNotFoundLabel)
                    ' The camera view is blanked too, so it does not keep showing the previous
                    ' acquisition.
                    Me.HistoricalCameraView.Image = New Atalasoft.Imaging.AtalaImage(DriverMgr.singleton.drv_camera.resolution.Width, DriverMgr.singleton.drv_camera.resolution.Height, Atalasoft.Imaging.PixelFormat.Pixel8bppGrayscale, Color.Black)
                    Exit Sub
                End Try
                ShowPhaseAndDisplacement(selectedroi)
                TabControl1.TabPages(TabControl1.SelectedIndex).Controls.Add(tabOutputs)
                ' As with phase and displacement, the brightness image is used only when exactly
                ' one such output carries an image; otherwise a black frame is shown.
                sourceDisplays = From C In selectedroi.Outputs Where (C.Config.GetType() Is GetType(OutputConfigSourceDataBrightness))
                If sourceDisplays.Count = 1 AndAlso sourceDisplays(0).Image IsNot Nothing Then
                    With sourceDisplays(0).Image
                        SyncLock sourceDisplays(0).Image
                            Me.HistoricalCameraView.Image = AtalaImage.FromBitmap(sourceDisplays(0).Image)
                        End SyncLock
                    End With
                Else
                    Me.HistoricalCameraView.Image = New Atalasoft.Imaging.AtalaImage(DriverMgr.singleton.drv_camera.resolution.Width, DriverMgr.singleton.drv_camera.resolution.Height, Atalasoft.Imaging.PixelFormat.Pixel8bppGrayscale, Color.Black)
                End If
                ' Binds the historical view to this acquisition and the chosen ROI name, and
                ' labels its tab with the acquisition tab's caption.
                HistoricalCameraView.SetRecipe(WorkingresultRecipe.ProfileAcq(TabControl1.SelectedIndex), False)
                HistoricalCameraView.SelectedROI = mSelectedROI
                tabpageHistorical.Text = "Historical - " & TabControl1.TabPages(TabControl1.SelectedIndex).Text
        End Select

    End Sub

    ''' <summary>
    ''' The "Highlight" curve holds at most one point, a copy of the temperature point at the given
    ''' index. An index outside the curve, such as -1, leaves it empty.
    ''' </summary>
    Private Sub HighlightMeasurementPoint(ByVal AcquisitionPointIndex As Integer)
        Dim CurveAtPoint As LineItem = CType(ZedGraphControl1.GraphPane.CurveList("Highlight"), LineItem)
        CurveAtPoint.Clear()

        Dim CurveOfInterest As LineItem = CType(ZedGraphControl1.GraphPane.CurveList(ProfileActionValue.Temperature.ToString), LineItem)
        If AcquisitionPointIndex >= 0 And AcquisitionPointIndex < CurveOfInterest.NPts Then
            Dim PointAtPoint As PointPair = CurveOfInterest.Points(AcquisitionPointIndex)
            CurveAtPoint.AddPoint(PointAtPoint)
        End If

        ' The graph is rescaled and redrawn here only while the profiler is paused.
        If ThermalProfiler.singleton.state = ThermalProfiler.State_t.Paused Then
            ZedGraphControl1.AxisChange()
            ZedGraphControl1.Invalidate()
        End If
    End Sub

#End Region

#Region "Startup and Shutdown Code"
    Private Sub frmThermalProfile_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

    End Sub
#End Region

#Region "Menu Strip"
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        OpenAboutWindow()
    End Sub

    Private Sub OpenAboutWindow()
        Dim splashForm As IfrmSplash = New frmSplash(FormBorderStyle.FixedDialog, Me)

        Dim Version As System.Version
        Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim fversion As String = "Version " & Version.Major & "." & Version.Minor & "." & Version.Build
        Dim Application As String = "Thermal Profiler"

        splashForm.Application = Application
        splashForm.Version = fversion
        splashForm.StudioOrFrameworkLabelFormat = frmSplash.LabelFormatValue.Studio
        splashForm.Copyright = My.Application.Info.Copyright

        splashForm.Icon = Me.Icon

        splashForm.TopMost = True
        splashForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' The base class handles the message first. For WM_SYSCOMMAND the low four bits of wParam are
    ''' masked off before comparing against maximize and restore.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        Const WM_SYSCOMMAND As Int32 = &H112
        Const SC_MAXIMIZE As Int32 = &HF030
        Const SC_RESTORE As Int32 = &HF120

        Select Case m.Msg
            Case WM_SYSCOMMAND
                Select Case m.WParam.ToInt32 And &HFFF0
                    Case SC_MAXIMIZE, SC_RESTORE

                        If Not mfrmCoolingControl Is Nothing Then
                            ' Pumps pending messages so the form's new size is in effect before
                            ' the dialog is positioned.
                            Application.DoEvents()
                            ' Centres the cooling dialog, raised by half the menu height plus 6
                            ' pixels. For a 1200x800 form, a 400x300 dialog and a 24-pixel menu: X
                            ' = 600-200 = 400 and Y = 400-150-12-6 = 232.
                            mfrmCoolingControl.Location = New Point(CInt(Me.Width / 2 - mfrmCoolingControl.Width / 2), CInt(Me.Height / 2 - mfrmCoolingControl.Height / 2 - MenuStrip1.Height / 2 - 6))
                        End If

                End Select
        End Select

    End Sub
    Private Sub ThermocoupleMonitorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThermocoupleMonitorToolStripMenuItem.Click
        Dim frmTemp As New frmThermocoupleMonitor
        frmTemp.ShowDialog()

        ' After the modal monitor closes, the cooling dialog's exhaust power is refreshed from the
        ' controller. CInt rounds half to even, so 42.5 becomes 42.
        If Me.mfrmCoolingControl IsNot Nothing Then
            Me.mfrmCoolingControl.ExhaustPower = CInt(DriverMgr.singleton.drv_temperature_controller.exhaust_power)
        End If
    End Sub

    Private Sub UserManualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserManualToolStripMenuItem.Click
        LaunchManual()
    End Sub

    Private Sub LaunchManual()
        ' Looks under the Program Files folder only. Process.Start opens the PDF with the shell's
        ' default handler, and a missing file gives a message box instead.
        Dim manualFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Examplesoft\User Manuals\Thermal Profiler User Manual.pdf"
        If System.IO.File.Exists(manualFile) Then
            Process.Start(manualFile)
        Else
            MessageBox.Show("User Manual PDF document not found.", "Help Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If
    End Sub
    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LaunchOptionsDialog()
    End Sub

    ''' <summary>
    ''' Edits a one-item list holding the temperature controller's global property set. On OK, item
    ''' 0 is imported back into the controller; Cancel discards the edits.
    ''' </summary>
    Private Sub LaunchOptionsDialog()
        Dim frm As New frmProperties
        frm.AutoAdjustHeight = False
        frm.DialogButtons = frmProperties.DialogButtonsValue.OKCancel
        frm.HelpVisible = True
        frm.Text = "Thermal Profiler Options"
        frm.Size = New Size(350, 450)
        Dim property_sets As New List(Of property_set)
        property_sets.Add(DriverMgr.singleton.drv_temperature_controller.global_properties)
        frm.PropertySet = property_sets
        If frm.ShowDialog = DialogResult.OK Then
            DriverMgr.singleton.drv_temperature_controller.global_properties.import(frm.PropertySet(0))
        End If
    End Sub

#End Region

#Region "Recipe Tool"
    Public Property RecipeTool() As RecipeTool
        Get
            Return Me.mRecipeTool
        End Get
        Set(ByVal Value As RecipeTool)
            Me.mRecipeTool = Value
        End Set
    End Property

#End Region

End Class
