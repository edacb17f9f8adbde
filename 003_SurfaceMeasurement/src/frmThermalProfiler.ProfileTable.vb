' Builds the profile table grid and holds shared helpers for oven setup decisions. One helper maps
' each supported oven performance preset to a fixed bottom heater inner/outer max power pair, and
' another decides from the equipment type whether lowering while heating is supported.
' InitializeTable creates a fresh grid with four fixed, read-only, centered columns, wires its
' mouse and drag-and-drop handlers, and sizes its width to fit those columns.
Imports System.ComponentModel
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Utility

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region "Data Members"
    Private WithEvents myRecentProfile As RecentItems

#End Region

#Region "Bottom Heater Inner and Outer Max Power Setting"
    ''' <summary>
    ''' Each supported preset maps to a fixed pair, for example Standard gives (95, 100). An enum
    ''' value not listed in the Select returns the unassigned local.
    ''' </summary>
    Public Shared Function PredefinedBottomHeaterInnerOuterMaxPower(ByVal OvenPerformance As AXP2OvenPerformanceValue) As BottomHeaterInnerOuterMaxPower
        Dim bottomHeaterInnerOuterMaxPower As BottomHeaterInnerOuterMaxPower
        Select Case OvenPerformance
            Case AXP2OvenPerformanceValue.Custom
                ' Custom has no predefined pair, so it throws instead of returning a value.
                Throw New Exception("AXP2OvenPerformanceValue.Custom is not supported.")
            Case AXP2OvenPerformanceValue.Standard
                bottomHeaterInnerOuterMaxPower = New BottomHeaterInnerOuterMaxPower(95, 100)
            Case AXP2OvenPerformanceValue.MaxHeating
                bottomHeaterInnerOuterMaxPower = New BottomHeaterInnerOuterMaxPower(100, 100)
            Case AXP2OvenPerformanceValue.TopBottomUniformity
                bottomHeaterInnerOuterMaxPower = New BottomHeaterInnerOuterMaxPower(0, 100)
        End Select
        Return bottomHeaterInnerOuterMaxPower
    End Function

#End Region

#Region "Support Lowering while Heating"
    Public Shared Function SupportsLowerWhileHeating(ByVal Equipment As AnalysisEngine.Equipment_t) As Boolean

        'there are some scripts that assume all thermoires support lowering for the "heating failed" alarm.
        If Equipment.ToString.ToLower.StartsWith("thermoire") Then
            Return True
        End If

        ' Only these listed equipment types support lowering; any other value returns False.
        Select Case Equipment
            Case AnalysisEngine.Equipment_t.AX2
                Return True
            Case AnalysisEngine.Equipment_t.M300
                Return True
            Case AnalysisEngine.Equipment_t.M320
                Return True
            Case AnalysisEngine.Equipment_t.PT2
                Return True
            Case AnalysisEngine.Equipment_t.LT9
                Return True
            Case AnalysisEngine.Equipment_t.HP
                Return True
            Case AnalysisEngine.Equipment_t.LT450
                Return True
            Case AnalysisEngine.Equipment_t.FPS300
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

    Public Property ShowModeChangeNotification() As Boolean
        Get
            Return mShowModeChangeNotification
        End Get
        Set(ByVal value As Boolean)
            mShowModeChangeNotification = value
        End Set
    End Property

    'make the table
    Private Sub InitializeTable()
        ' A new grid instance is created on every call, so the handlers below are attached to that
        ' instance only.
        mDataGridView = New AdvancedDataGridView(False)

        AddHandler mDataGridView.MouseDown, AddressOf mDataGridView_MouseDown
        mDataGridView.AllowDrop = True

        AddHandler mDataGridView.DragEnter, AddressOf Profile_DragEnter
        AddHandler mDataGridView.DragDrop, AddressOf Profile_DragDrop

        ' Double buffering reduces flicker when the grid repaints.
        DataGridViewExtensions.DoubleBuffered(mDataGridView, True)
        mDataGridView.Dock = DockStyle.Fill

        mDataGridView.SelectionPrevention = AdvancedDataGridView.SelectionPreventionValue.Blue

        Dim Idx As New DataGridViewTextBoxColumn
        Dim Time As New DataGridViewTextBoxColumn
        Dim colCommand As New DataGridViewTextBoxColumn
        Dim colSetpoint As New DataGridViewTextBoxColumn
        Idx.Name = "colIndex"
        Idx.HeaderText = "Index"
        Idx.Width = 55
        Time.Name = "colTime"
        Time.HeaderText = "Time"
        Time.Width = 55

        colCommand.Name = "colCommand"
        colCommand.HeaderText = "Actions"
        colCommand.Width = 160

        colSetpoint.HeaderText = "Setpoint"
        colSetpoint.Name = "colSetpoint"
        colSetpoint.Width = 65

        ' The order of adding sets the display order: Index, Time, Actions, Setpoint.
        mDataGridView.Columns.Add(Idx)
        mDataGridView.Columns.Add(Time)
        mDataGridView.Columns.Add(colCommand)
        mDataGridView.Columns.Add(colSetpoint)

        mDataGridView.MultiSelect = False
        mDataGridView.AllowUserToAddRows = False
        mDataGridView.AllowUserToDeleteRows = False
        mDataGridView.AllowUserToResizeColumns = False
        mDataGridView.AllowUserToResizeRows = False
        mDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        mDataGridView.RowHeadersVisible = False

        'set their default style
        For Each Column As DataGridViewColumn In mDataGridView.Columns
            Column.SortMode = DataGridViewColumnSortMode.NotSortable
            Column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Column.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            Column.ReadOnly = True
        Next

        ' Width is the sum of the visible column widths (55+55+160+65 = 335), plus 4, plus the
        ' vertical scroll bar width. For example, a 17-pixel scroll bar gives 356, so all columns
        ' fit without horizontal scrolling.
        mDataGridView.Width = mDataGridView.Columns.GetColumnsWidth(DataGridViewElementStates.Visible) + _
            +4 + SystemInformation.VerticalScrollBarWidth

        'clear all the data in the table.
        mDataGridView.Rows.Clear()
    End Sub

End Class
