' Connects the form to engine events, keeps the floating cooling-control window inside the form,
' and builds the chart and the profile data table. It also handles the grid's right-click menus,
' dropping a profile file onto the chart, renaming thermocouples, showing or hiding info columns,
' and switching manual mode. InitializeGraph creates ZedGraphControl1 and gives each thermocouple
' curve a Tag holding its 1-based number. tsmiRenameThermocouple_Click later finds the curve, and
' the grid column, by that number, so InitializeGraph must run first. The driver's tc_names list
' and UserConfiguration.Singleton are shared by several handlers here.
Imports System.Drawing.Imaging
Imports VelmeRel.Utility.PointInPolygon
Imports ZedGraph
Imports VelmeRel.ThermalProfile
Imports System.Threading.Timer
Imports System.IO
Imports VelmeRel.Recipe
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports VelmeRel.Utility
Imports VelmeRel.Controls
Imports Velmerel.StudioControls
Imports System.Runtime.InteropServices

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region " Variables "
    'app data
#Region "Fields"

    'form data

#End Region
#End Region

    ''' <summary>
    ''' Reads the current value straight from the temperature controller driver, because the event
    ''' passes no value. The label check covers the event arriving before the status strip item
    ''' exists.
    ''' </summary>
    Private Sub mfrmCoolingControl_ExhaustPowerChanged(sender As Object)
        If (tsslExhaustPower IsNot Nothing) Then
            tsslExhaustPower.Text = "Exhaust Power: " & VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.exhaust_power & "%"
        End If
    End Sub
    Private Sub mfrmCoolingControl_Moved(sender As Object, CurrentLocation As System.Drawing.Point)
        AdjustCoolingControlFormPosition(CurrentLocation)
    End Sub
    ''' <summary>
    ''' Pulls the cooling-control window back inside the form's DisplayRectangle. A coordinate of -1
    ''' means "no correction on this axis". For example, with Right = 800, a window width of 200 and
    ''' a current X of 700, X becomes 600 and Y stays -1 until it is filled in below. If the window
    ''' is out on both sides of one axis, the right or bottom check runs last and wins.
    ''' </summary>
    Private Sub AdjustCoolingControlFormPosition(CurrentLocation As System.Drawing.Point)

        If (mfrmCoolingControl IsNot Nothing) Then
            Dim NewLocation As Point = New Point(-1, -1)

            If CurrentLocation.X < 0 Then
                NewLocation.X = 0
            End If
            If CurrentLocation.Y < 0 Then
                NewLocation.Y = 0
            End If
            If CurrentLocation.X + mfrmCoolingControl.Width > Me.DisplayRectangle.Right Then
                NewLocation.X = Me.DisplayRectangle.Right - mfrmCoolingControl.Width
            End If
            If CurrentLocation.Y + mfrmCoolingControl.Height > Me.DisplayRectangle.Bottom Then
                NewLocation.Y = Me.DisplayRectangle.Bottom - mfrmCoolingControl.Height
            End If
            ' Location is set only when at least one axis was corrected. Before that, any axis
            ' left at -1 takes its current coordinate, so only the overflowing axis moves.
            If Not (NewLocation.X = -1 And NewLocation.Y = -1) Then
                If NewLocation.X > -1 And NewLocation.Y = -1 Then
                    NewLocation.Y = CurrentLocation.Y
                End If
                If NewLocation.X = -1 And NewLocation.Y > -1 Then
                    NewLocation.X = CurrentLocation.X
                End If
                mfrmCoolingControl.Location = NewLocation
            End If
        End If
    End Sub
    ''' <summary>
    ''' Picks which context menu the grid will open, based on where the right-click landed. The menu
    ''' is cleared first, so row headers and other areas not listed get no menu at all.
    ''' </summary>
    Private Sub mDataGridView_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim oDataSheet As DataGridView = sender
            Dim oHTI As DataGridView.HitTestInfo = oDataSheet.HitTest(e.X, e.Y)
            ' The menu is shown by the grid itself, which makes the grid its SourceControl (Show does not under Mono).
            oDataSheet.ContextMenuStrip = Nothing
            Select Case oHTI.Type
                Case DataGridViewHitTestType.Cell, DataGridViewHitTestType.None
                    oDataSheet.ContextMenuStrip = Me.ContextMenuStrip1
                Case DataGridViewHitTestType.ColumnHeader
                    ' Renaming is disabled while the profiler is running but stays visible. Only
                    ' columns that carry a Tag offer the rename item. The Tag is copied onto the
                    ' menu item so the click handler knows which thermocouple to rename.
                    Me.tsmiRenameThermocouple.Enabled = Not (VelmeRel.Engine.ThermalProfiler.singleton.IsRunning)
                    Dim v As Object = oDataSheet.Columns(oHTI.ColumnIndex).Tag
                    If v Is Nothing Then
                        Me.tsmiRenameThermocoupleSeparator.Visible = False
                        Me.tsmiRenameThermocouple.Visible = False
                    Else
                        Me.tsmiRenameThermocoupleSeparator.Visible = True
                        Me.tsmiRenameThermocouple.Visible = True
                        Me.tsmiRenameThermocouple.Tag = v
                        Me.tsmiRenameThermocouple.Text = "Rename TC " & v & "..."
                    End If
                    oDataSheet.ContextMenuStrip = Me.ctxmnuColumnHeader
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Shows the copy cursor only for file drops. Other data keeps the default effect, so DragDrop
    ''' is not raised for it.
    ''' </summary>
    Private Sub Profile_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    ''' <summary>
    ''' Defers the work through BeginInvoke so the drop event returns before the profile loads or an
    ''' error box opens.
    ''' </summary>
    Private Sub Profile_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim args(1) As Object
        args(0) = sender
        args(1) = e
        Me.BeginInvoke(New DragDropDelegate(AddressOf Profile_DragDrop_Handler), args)
    End Sub
    ''' <summary>
    ''' Accepts exactly one file, and only if its extension matches the first supported profile
    ''' type, compared without case. The folder is remembered only when LoadProfile reports success.
    ''' </summary>
    Private Sub Profile_DragDrop_Handler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim t() As String = e.Data.GetData(DataFormats.FileDrop)
        If t Is Nothing OrElse t.Count = 0 Then
            Exit Sub
        Else
            If t.Count > 1 OrElse Not t(0).ToLower.EndsWith(VelmeRel.ThermalProfile.InputProfile.SupportedFileType(0).Extension.ToLower) Then
                MessageBox.Show("Drag and Drop only supports a single akx_profile file.", "Drag And Drop Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                If LoadProfile(t(0)) Then
                    UserConfiguration.Singleton.OpenProfilePath = System.IO.Path.GetDirectoryName(t(0))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The menu Tag is the 1-based thermocouple number, so tc_names is indexed with tcNum - 1. For
    ''' example, tcNum = 3 uses tc_names(2). That name is also removed from the dialog's copy of the
    ''' list, so the dialog receives only the other thermocouples' names.
    ''' </summary>
    Private Sub tsmiRenameThermocouple_Click(sender As Object, e As EventArgs)
        Dim tcNum As Integer = CType(Me.tsmiRenameThermocouple.Tag, Integer)
        Dim myFrmThermocoupleNameDialog As frmThermocoupleNameDialog = New frmThermocoupleNameDialog(tcNum)
        myFrmThermocoupleNameDialog.ExistingThermocoupleNames.AddRange(VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names)
        myFrmThermocoupleNameDialog.ExistingThermocoupleNames.RemoveAt(tcNum - 1)
        myFrmThermocoupleNameDialog.ThermocoupleName = VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names(tcNum - 1)
        If myFrmThermocoupleNameDialog.ShowDialog = DialogResult.OK Then
            VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names(tcNum - 1) = myFrmThermocoupleNameDialog.ThermocoupleName
            ' First throws if no column or curve carries this number. It depends on the Tags set
            ' in InitializeGraph and when the table columns were added.
            Dim tcColumn As DataGridViewColumn = Me.mDataGridView.Columns.Cast(Of DataGridViewColumn).Where(Function(x) CType(x.Tag, Integer) = tcNum).First
            Dim tcCurve As LineItem = ZedGraphControl1.GraphPane.CurveList.Cast(Of LineItem).Where(Function(x) x.Tag = tcNum).First
            tcColumn.HeaderText = VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names(tcNum - 1)
            ' Rebuilds the column Name from the new header text, prefixed with "col" and
            ' camel-cased.
            tcColumn.Name = "col" & StringExtensions.ToCamelCase(tcColumn.HeaderText)
            tcCurve.Label.Text = VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names(tcNum - 1)
            Me.ZedGraphControl1.Refresh()
        End If
    End Sub


    ''' <summary>
    ''' Every menu item except the rename, show-all and hide-all entries is a per-column toggle
    ''' whose Tag holds the grid column's name. The exact type test skips separators.
    ''' </summary>
    Private Sub tsmiShowAllInfoColumns_Click(sender As Object, e As EventArgs)
        For Each o As System.Windows.Forms.ToolStripMenuItem In Me.ctxmnuColumnHeader.Items.Cast(Of ToolStripItem).Where(Function(x) x.GetType Is GetType(ToolStripMenuItem))
            If Not o Is Me.tsmiRenameThermocouple AndAlso Not o Is Me.tsmiShowAllInfoColumns AndAlso Not o Is Me.tsmiHideAllInfoColumns Then
                o.Checked = True
                Me.mDataGridView.Columns(o.Tag.ToString).Visible = True
            End If
        Next
        ' Once every column is visible, the saved hidden list is emptied to match.
        UserConfiguration.Singleton.ProfileTableHiddenColumns.Clear()
    End Sub

    Private Sub tsmiHideAllInfoColumns_Click(sender As Object, e As EventArgs)
        ' The list is cleared before the loop, so each column's menu Text is added only once. Note
        ' that the captions are stored, not the column names kept in Tag.
        UserConfiguration.Singleton.ProfileTableHiddenColumns.Clear()
        For Each o As System.Windows.Forms.ToolStripMenuItem In Me.ctxmnuColumnHeader.Items.Cast(Of ToolStripItem).Where(Function(x) x.GetType Is GetType(ToolStripMenuItem))
            If Not o Is Me.tsmiRenameThermocouple AndAlso Not o Is Me.tsmiShowAllInfoColumns AndAlso Not o Is Me.tsmiHideAllInfoColumns Then
                o.Checked = False
                Me.mDataGridView.Columns(o.Tag.ToString).Visible = False
                UserConfiguration.Singleton.ProfileTableHiddenColumns.Add(o.Text)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Toggles manual mode. Slot 0 of TableLayoutPanel1 holds the chart in manual mode and
    ''' lblProfileStatus otherwise. Whatever control sits there is removed and the right one is
    ''' added. SetChildIndex puts it back at index 0, so the Item(0) check stays valid on the next
    ''' toggle.
    ''' </summary>
    Private Sub tsmiManualMode_Click(sender As Object, e As EventArgs)
        tsmiManualMode.Checked = Not tsmiManualMode.Checked
        PauseResumeToolStripMenuItem.Visible = Not tsmiManualMode.Checked
        If tsmiManualMode.Checked Then
            Me.tsslErrorBand.Text = "Error Band: n/a"
            Me.ZedGraphControl1.GraphPane.Title.Text = "Profile"
            'remove lblProfileStatus from tablelayoutpanel1
            If Not Me.TableLayoutPanel1.Controls.Item(0) Is Me.ZedGraphControl1 Then
                Me.TableLayoutPanel1.Controls.RemoveAt(0)
                Me.TableLayoutPanel1.Controls.Add(Me.ZedGraphControl1, 0, 0)
                Me.TableLayoutPanel1.Controls.SetChildIndex(Me.ZedGraphControl1, 0)
                ' Only cleared when the layout actually switches into manual mode, dropping the
                ' loaded output profile.
                myOutputProfile = Nothing
            End If
            With Me.ZedGraphControl1.GraphPane
                ' Manual mode starts from the same fixed 0–600 s by 0–300 °C view that
                ' InitializeGraph uses.
                .XAxis.Scale.Min = 0.0
                .XAxis.Scale.Max = 600.0
                .YAxis.Scale.Min = 0.0
                .YAxis.Scale.Max = 300.0
            End With
            Me.ZedGraphControl1.AxisChange()
            Me.ZedGraphControl1.Invalidate()
            Me.ZedGraphControl1.Refresh()
            FileToolStripMenuItem.Enabled = False
            Load2ToolStripMenuItem.Visible = False
            StartStopToolStripMenuItem.Enabled = True

            ' Centres the manual controls panel. For example, a form width of 1000 and a panel
            ' width of 400 give X = 300. Y is shifted up by half the menu strip height plus 6.
            myManualProfileControls.Panel.Location = New System.Drawing.Point(Me.Width / 2 - myManualProfileControls.Panel.Width / 2, Me.Height / 2 - myManualProfileControls.Panel.Height / 2 - Me.MenuStrip1.Height / 2 - 6)
            myManualProfileControls.Panel.BringToFront()
            myManualProfileControls.Panel.Visible = True
            myManualProfileControls.Panel.Refresh()
            Me.TableLayoutPanel1.Refresh()
        Else
            Me.tsslErrorBand.Text = "Error Band: " & UserConfiguration.Singleton.ErrorBand.val & " °C"
            If Not Me.TableLayoutPanel1.Controls.Item(0) Is Me.lblProfileStatus Then
                Me.TableLayoutPanel1.Controls.RemoveAt(0)
                Me.TableLayoutPanel1.Controls.Add(Me.lblProfileStatus, 0, 0)
                Me.TableLayoutPanel1.Controls.SetChildIndex(Me.lblProfileStatus, 0)
            End If
            FileToolStripMenuItem.Enabled = True
            Load2ToolStripMenuItem.Visible = True
            myManualProfileControls.Panel.Visible = False
            myManualProfileControls.Panel.Refresh()
            Me.TableLayoutPanel1.Refresh()
        End If
        ' Both directions end by clearing the chart, the table and the tabs, so no data from the
        ' other mode remains.
        ClearGraph()
        ClearTable()
        clear_tabs()
    End Sub
    ''' <summary>
    ''' While the recipe processor is busy, the dialog's counters are refreshed on each tick. When
    ''' it goes idle, the dialog is hidden and DoEvents lets the hide take effect before focus
    ''' returns to this form.
    ''' </summary>
    Private Sub myBackgroundSaveProgressDialog_TimerTick(sender As Object)
        If VelmeRel.Engine.RecipeProcessor.singleton.Idle Then
            myBackgroundSaveProgressDialog.TopMost = False
            myBackgroundSaveProgressDialog.Hide()
            Application.DoEvents()
            Me.Focus()
        Else
            If Me.tsslAnalysisQueue IsNot Nothing Then Me.tsslAnalysisQueue.Text = "Analysis Queue = " & VelmeRel.Engine.RecipeProcessor.singleton.BackLog
            If Me.tsslFilesSaved IsNot Nothing Then Me.tsslFilesSaved.Text = "Files Saved = " & VelmeRel.Engine.RecipeProcessor.singleton.TotalFilesSaved
        End If
    End Sub
    ''' <summary>
    ''' Subscribes to the engine's singleton events and to menu and status items. Handlers for items
    ''' that may be Nothing are attached only when the item exists. AddHandler does not check for an
    ''' existing subscription, so every call attaches each engine handler again.
    ''' </summary>
    Private Sub connectEvents()
        AddHandler myBackgroundSaveProgressDialog.TimerTick, AddressOf myBackgroundSaveProgressDialog_TimerTick
        AddHandler VelmeRel.Engine.EventMgr.singleton.MESSAGE, AddressOf Engine_MESSAGE
        AddHandler VelmeRel.Engine.EventMgr.singleton.WARNING, AddressOf Engine_WARNING
        AddHandler VelmeRel.Engine.EventMgr.singleton.WARNING_CLEAR, AddressOf Engine_WARNING_CLEAR
        AddHandler VelmeRel.Engine.EventMgr.singleton.ANALYSIS_START, AddressOf Engine_ANALYSIS_START
        AddHandler VelmeRel.Engine.EventMgr.singleton.ROI_ANALYZED, AddressOf Engine_ROI_ANALYZED
        AddHandler VelmeRel.Engine.EventMgr.singleton.ANALYSIS_END, AddressOf Engine_ANALYSIS_END
        AddHandler VelmeRel.Engine.EventMgr.singleton.SAVE_COMPLETE, AddressOf Engine_SAVE_COMPLETE
        AddHandler VelmeRel.Engine.EventMgr.singleton.CAMERA_IMAGE, AddressOf Engine_CAMERA_IMAGE
        AddHandler VelmeRel.Engine.EventMgr.singleton.DAQ_RESULT, AddressOf Engine_DAQ_RESULT
        AddHandler VelmeRel.Engine.EventMgr.singleton.ENGINE_STATE_CHANGED, AddressOf Engine_ENGINE_STATE_CHANGED
        If Me.OptionsToolStripMenuItem IsNot Nothing Then AddHandler OptionsToolStripMenuItem.Click, AddressOf OptionsToolStripMenuItem_Click
        If tsmiTabsFollowProfileProgress IsNot Nothing Then
            AddHandler tsmiTabsFollowProfileProgress.Click, AddressOf tsmiTabsFollowProfileProgress_Click
        End If
        If HistoricalCameraView IsNot Nothing Then
            AddHandler HistoricalCameraView.SelectedROIChanged, AddressOf HistoricalCameraView_SelectedROIChanged
        End If
        If tsmiOpenFolder IsNot Nothing Then AddHandler tsmiOpenFolder.Click, AddressOf OpenFolderToolStripMenuItem_Click
        If tsmiBlower IsNot Nothing Then AddHandler tsmiBlower.Click, AddressOf tsmiBlowerMenuItemClicked
        If tsmiExhaust IsNot Nothing Then AddHandler tsmiExhaust.Click, AddressOf tsmiExhaustMenuItemClicked
        AddHandler VelmeRel.Engine.EventMgr.singleton.PROFILE_ERROR, AddressOf ThermalProfiler_ERROR
        AddHandler VelmeRel.Engine.EventMgr.singleton.PROFILE_STEP, AddressOf ThermalProfiler_STEP
        AddHandler VelmeRel.Engine.EventMgr.singleton.PROFILE_STOP, AddressOf ThermalProfiler_STOP
        AddHandler VelmeRel.Engine.EventMgr.singleton.PROFILER_STATE_CHANGED, AddressOf ThermalProfiler_STATE_CHANGED
        If Me.TabDisplaySaveImageToolStripMenuItem IsNot Nothing Then
            AddHandler TabDisplaySaveImageToolStripMenuItem.Click, AddressOf SaveImageAsToolStripMenuItem_Click
        End If
        If Me.tsslPowerOutputLimit IsNot Nothing Then
            AddHandler tsslPowerOutputLimit.Click, AddressOf tsslPowerOutputLimit_Click
        End If
    End Sub
    ''' <summary>
    ''' The checked state is mirrored into mTabsFollowProfileProgress.
    ''' </summary>
    Private Sub tsmiTabsFollowProfileProgress_Click(sender As Object, e As EventArgs)
        Me.tsmiTabsFollowProfileProgress.Checked = Not Me.tsmiTabsFollowProfileProgress.Checked
        Me.mTabsFollowProfileProgress = Me.tsmiTabsFollowProfileProgress.Checked
    End Sub
    ''' <summary>
    ''' The selection is ignored when there are no tabs. Otherwise the ROI is shown and its full
    ''' name within the recipe is remembered.
    ''' </summary>
    Private Sub HistoricalCameraView_SelectedROIChanged(ByVal sender As Object, ByVal Roi As ROI)
        If Me.TabControl1.TabCount = 0 Then
            Exit Sub
        Else
            ShowPhaseAndDisplacement(Roi)
            Me.mSelectedROI = Roi.FullNameWithinRecipe
        End If
    End Sub

    Private Sub TabGotoMostRecentToolStripMenuItem_Click(sender As Object, e As EventArgs)
        TabControl1.SelectedIndex = TabControl1.TabCount - 1
    End Sub

#Region "Graph"
    ''' <summary>
    ''' Builds the chart and the matching table columns. Curves are added in this order: a
    ''' "Highlight" marker, one icon curve per profile action, a PAUSE indicator, one curve per user
    ''' thermocouple, then "Desired Profile". Zoom and pan are turned off, so mouse clicks on the
    ''' chart go to this form's own mouse handlers.
    ''' </summary>
    Private Sub InitializeGraph()
        Me.ZedGraphControl1 = New ZedGraph.ZedGraphControl
        Me.ZedGraphControl1.AllowDrop = True
        AddHandler ZedGraphControl1.DragEnter, AddressOf Profile_DragEnter
        AddHandler ZedGraphControl1.DragDrop, AddressOf Profile_DragDrop
        AddHandler ZedGraphControl1.MouseDownEvent, AddressOf ZedGraphControl1_MouseDownEvent
        AddHandler ZedGraphControl1.MouseMoveEvent, AddressOf ZedGraphControl1_MouseMoveEvent
        AddHandler ZedGraphControl1.MouseHover, AddressOf ZedGraphControl1_MouseHover

        Me.ZedGraphControl1.IsEnableZoom = False
        Me.ZedGraphControl1.IsEnableHZoom = False
        Me.ZedGraphControl1.IsEnableVZoom = False
        Me.ZedGraphControl1.IsEnableHPan = False
        Me.ZedGraphControl1.IsEnableVPan = False

        myPane = Me.ZedGraphControl1.GraphPane
        myPane.XAxis.MajorTic.IsOpposite = False
        myPane.XAxis.MinorTic.IsOpposite = False
        myPane.YAxis.MajorTic.IsOpposite = False
        myPane.YAxis.MinorTic.IsOpposite = False
        myPane.Border.IsVisible = False
        myPane.Chart.Border.IsVisible = False

        myPane.XAxis.Title.Text = "Time (s)"
        myPane.YAxis.Title.Text = "Temperature (°C)"

        myPane.Legend.Border.IsVisible = False

        myPane.Legend.Position = LegendPos.BottomCenter
        myPane.Title.FontSpec.Size = 12
        Dim oImage As Bitmap

        ' This curve draws no line and no legend entry. It shows only an 18-point bordered square
        ' at whatever points are added to it.
        Dim myHighLight As LineItem = myPane.AddCurve("Highlight", New PointPairList(), Color.Black, SymbolType.Square)
        myHighLight.Line.IsVisible = False
        myHighLight.Symbol.Size = 18
        myHighLight.Symbol.Border.IsVisible = True
        myHighLight.Label.IsVisible = False

        ' An action whose icon lookup throws gets no curve. An action whose icon is Nothing still
        ' gets a curve, but it keeps no symbol.
        myActions = New List(Of ProfileActionValue)([Enum].GetValues(GetType(ProfileActionValue)))
        For Each oAction As ProfileActionValue In myActions
            Try
                oImage = ActionIcon(oAction).ToBitmap
            Catch ex As Exception
                Continue For
            End Try
            myHighLight = myPane.AddCurve(oAction.ToString, New PointPairList(), Color.Black, SymbolType.None)
            If oImage Is Nothing Then
            Else
                With myHighLight.Symbol
                    .Type = SymbolType.Square
                    ' The icon bitmap is tiled as the fill of a borderless 16-point square, so
                    ' each point on this curve draws as the action's icon.
                    .Fill = New Fill(oImage, Drawing2D.WrapMode.Tile)
                    .Size = 16
                    .Border.IsVisible = False
                    .IsVisible = True
                End With
                myHighLight.Line.IsVisible = False
                myHighLight.Label.IsVisible = False
            End If
        Next

        myHighLight = myPane.AddCurve(ProfileActionValue.PAUSE.ToString & "Indicator", New PointPairList(), Color.Black, SymbolType.None)
        With myHighLight.Symbol
            .Type = SymbolType.Square
            .Size = 18
        End With
        myHighLight.Line.IsVisible = False
        myHighLight.Label.IsVisible = False


        Dim TCNAme As String
        ' Builds one table column and one curve per user thermocouple. The curve Tag is idx + 1,
        ' while ActiveThermocouple is checked with the 0-based idx. The first thermocouple is
        ' always shown. For example, with 4 thermocouples and ActiveThermocouple = {2}, the first
        ' and third curves are visible and the other two are hidden.
        For idx As Integer = 0 To VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_count_user - 1
            TCNAme = VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.tc_names(idx)
            AddTableColumn(TCNAme, idx + 1)
            myHighLight = myPane.AddCurve(TCNAme, New PointPairList(), Global.VelmeRel.Utility.Misc.StandardLineColors(idx), SymbolType.None)
            myHighLight.Tag = idx + 1
            myHighLight.Line.Width = 2
            If idx > 0 And Not UserConfiguration.Singleton.ActiveThermocouple.Contains(idx) Then
                myHighLight.IsVisible = False
                myHighLight.Label.IsVisible = False
            End If
        Next

        ' The frame temperature column is added only for SPRO31 equipment.
        If VelmeRel.Engine.AnalysisEngine.singleton.Equipment = VelmeRel.Engine.AnalysisEngine.Equipment_t.SPRO31 Then
            AddTableColumn("Frame Temperature")
        End If
        AddTableColumn("Delta T")
        Dim l As List(Of String) = VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.power_out_names
        ' PowerOutIndicies are positions in the driver's power_out_names list, and each one adds a
        ' column named from that list.
        For Each i As Integer In Me.PowerOutIndicies
            AddTableColumn(l(i))
        Next

        ' Added last, in gray, with no legend entry.
        myHighLight = myPane.AddCurve("Desired Profile", New PointPairList(), Color.Gray, SymbolType.None)
        myHighLight.Line.Width = 2
        myHighLight.Label.IsVisible = False

        myPane.XAxis.Scale.Min = 0.0
        myPane.XAxis.Scale.Max = 600.0
        myPane.YAxis.Scale.Min = 0.0
        myPane.YAxis.Scale.Max = 300.0
        Me.ZedGraphControl1.AxisChange()
        Me.ZedGraphControl1.Invalidate()
        Me.ZedGraphControl1.Refresh()
        ' Every equipment type except ATHERMAL8 gets a Position column.
        If VelmeRel.Engine.AnalysisEngine.singleton.Equipment <> VelmeRel.Engine.AnalysisEngine.Equipment_t.ATHERMAL8 Then AddTableColumn("Position")

        ' This choice uses BasePlatform rather than Equipment. SPRO41, SPRO42 and PLUS add six
        ' fixed columns. Any other platform adds a single POL column, and only when the driver
        ' reports output-limit support.
        Select Case VelmeRel.Engine.AnalysisEngine.singleton.BasePlatform
            Case VelmeRel.Engine.AnalysisEngine.Equipment_t.SPRO41, VelmeRel.Engine.AnalysisEngine.Equipment_t.SPRO42, VelmeRel.Engine.AnalysisEngine.Equipment_t.PLUS
                AddTableColumn("THE")
                AddTableColumn("THFT")
                AddTableColumn("THSO")
                AddTableColumn("BHPOL")
                AddTableColumn("BHIMP")
                AddTableColumn("BHOMP")
            Case Else
                If VelmeRel.Engine.DriverMgr.singleton.drv_temperature_controller.OutputLimitSupported Then AddTableColumn("POL")
        End Select
    End Sub
#End Region
End Class
