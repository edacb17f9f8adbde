' Builds the form's two tables and the menus that control them. InitializeProfileGaugeTable adds a
' hidden separator and show item to ContextMenuStrip1 and builds a separate menu with hide and
' save items. It then creates a read-only, unsortable nine-column grid that uses that menu.
' AddTableColumn appends columns to mDataGridView, and each column added without a thermocouple
' index gets a checkable item in ctxmnuColumnHeader. That item's initial state comes from the
' hidden-column list in UserConfiguration. tsmiInfoColumnVisible_Click toggles a column through
' its item and keeps that list in step, keyed by header text.
Imports DesignTimeWizard.ControlExtensions
Imports VelmeRel.Controls
Imports VelmeRel.Controls.GeneralTable
Imports VelmeRel.Utility.StringExtensions
Imports VelmeRel.Utility
Imports SurfaceMeasurement.UserConfiguration
Partial Class frmThermalProfiler
	Inherits System.Windows.Forms.Form

    Private Sub InitializeProfileGaugeTable()
        ' The separator and show item are created hidden, so they stay off ContextMenuStrip1 until
        ' other code makes them visible.
        Me.tssShowProfileGaugesTableSeparator = New ToolStripSeparator With
            {
                .Visible = False
            }
        Me.ContextMenuStrip1.Items.Add(Me.tssShowProfileGaugesTableSeparator)

        Me.tsmiShowProfileGaugesTable = New ToolStripMenuItem("Show Profile Gauges Table", Nothing, AddressOf Me.tsmiShowProfileGaugesTable_Click)
        Me.tsmiShowProfileGaugesTable.Visible = False
        Me.ContextMenuStrip1.Items.Add(Me.tsmiShowProfileGaugesTable)

        Me.ctxmnuProfileGauges = New ContextMenuStrip
        AddHandler Me.ctxmnuProfileGauges.Opening, AddressOf Me.ctxmnuProfileGauges_Opening

        ' Items.Add with text, image and handler returns a ToolStripItem, so it is cast to keep a
        ' typed reference for later Enabled changes.
        Me.tsmiHideProfileGaugesTable = CType(ctxmnuProfileGauges.Items.Add("Hide Profile Gauges Table", Nothing, AddressOf Me.tsmiHideProfileGaugesTable_Click), ToolStripMenuItem)
        Me.tsmiSaveProfileGaugesTable = CType(ctxmnuProfileGauges.Items.Add("Save Table...", Nothing, AddressOf Me.tsmiSaveProfileGaugesTable_Click), ToolStripMenuItem)
        ' Saving starts disabled, so the item cannot be used until something enables it.
        Me.tsmiSaveProfileGaugesTable.Enabled = False

        ' The following properties must be set as soon as grid is created.
        Me.dgvProfileGauges = New AdvancedDataGridView(False) ' Do not allow table to be remembered (in terms of its width and sort information)
        Me.dgvProfileGauges.DoubleBuffered(True)
        Me.dgvProfileGauges.Dock = DockStyle.Fill
        Me.dgvProfileGauges.SelectionPrevention = AdvancedDataGridView.SelectionPreventionValue.Yes
        Me.dgvProfileGauges.ContextMenuStrip = Me.ctxmnuProfileGauges

        ' Set the table appearance.
        With Me.dgvProfileGauges
            .AlternatingRowsDefaultCellStyle.BackColor = Color.LightBlue

            ' The column names are the keys used by each following Columns(...) lookup, so
            ' renaming one means changing its width line as well.
            .Columns.Add("colIndex", "#")
            .Columns("colIndex").Width = 75
            .Columns.Add("colTC", "T/C")
            .Columns("colTC").Width = 55
            .Columns.Add("colGauge", "Gauge")
            .Columns("colGauge").Width = 212
            .Columns.Add("colName", "User Defined Gauge Name")
            .Columns("colName").Width = 212
            .Columns.Add("colInputParameters", "Input Parameters")
            .Columns("colInputParameters").Width = 146
            .Columns.Add("colPassingCriteria", "Passing Criteria")
            .Columns("colPassingCriteria").Width = 260
            .Columns.Add("colGaugeValue", "Value")
            .Columns("colGaugeValue").Width = 70
            .Columns.Add("colGaugeResult", "Result")
            .Columns("colGaugeResult").Width = 70
            .Columns.Add("colGaugePWI", "PWI (%)")
            .Columns("colGaugePWI").Width = 70

            .MultiSelect = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .RowHeadersVisible = False

            ' These settings apply to all nine columns, making every cell read-only, unsortable
            ' and centred.
            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.ReadOnly = True
            Next

            ' This runs after the loop so that the Gauge column alone ends up left-aligned; placed
            ' before the loop, the loop would reset it to centred.
            .Columns("colGauge").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

            ' The grid is left empty, with only its columns defined.
            .Rows.Clear()
        End With

    End Sub

    Private Sub AddTableColumn(ByVal Name As String)
        ' Passing 0 sends the column down the path that adds a visibility menu item.
        AddTableColumn(Name, 0) ' Only used for GAUGE columns
    End Sub
    Private Sub AddTableColumn(ByVal Name As String, ByVal UserThermocoupleIndex As Integer)
        ' This checks the form's width, not the column's, so the method fails on any form narrower
        ' than 30 pixels.
        If (Me.Width < 30) Then Throw New Exception("Width must be at least 30 pixels.")
        ' Empty and whitespace-only names are rejected because the name builds both the column
        ' name and its header.
        If (String.IsNullOrWhiteSpace(Name)) Then Throw New Exception("Name cannot be null")

        Dim column As New DataGridViewTextBoxColumn
        ' This column name is later stored in the menu item's Tag, and the click handler uses it
        ' to find the column.
        column.Name = "col" + Name.ToCamelCase

        Dim NameKey As String = Name
        ' Known long names get an abbreviated header with the full name as tooltip, such as "Top
        ' Heater Power (%)" shown as "THP". Known short codes keep their text and get a
        ' descriptive tooltip. Every known name gets a fixed width of 55.
        Select Case NameKey
            Case "Bottom Heater Inner Power (%)"
                column.HeaderText = "BHIP"
                column.ToolTipText = Name
                column.Width = 55
            Case "Bottom Heater Outer Power (%)"
                column.HeaderText = "BHOP"
                column.ToolTipText = Name
                column.Width = 55
            Case "Top Heater Power (%)"
                column.HeaderText = "THP"
                column.ToolTipText = Name
                column.Width = 55
            Case "Frame Temperature"
                column.HeaderText = "FT"
                column.ToolTipText = Name
                column.Width = 55
            Case "Control Mode"
                column.HeaderText = "CM"
                column.ToolTipText = Name
                column.Width = 55
            Case "Exhaust Speed Limit (%)"
                column.HeaderText = "ESL"
                column.ToolTipText = Name
                column.Width = 55
            Case "Exhaust Speed (%)"
                column.HeaderText = "ES"
                column.ToolTipText = Name
                column.Width = 55
            Case "Exhaust Status"
                column.HeaderText = "EST"
                column.ToolTipText = Name
                column.Width = 55
            Case "Blower Status"
                column.HeaderText = "BS"
                column.ToolTipText = Name
                column.Width = 55
            Case "Exhaust Gate Status"
                column.HeaderText = "EGS"
                column.ToolTipText = Name
                column.Width = 55
            Case "THE"
                column.HeaderText = Name
                column.ToolTipText = "Top Heater Enabled (GUI)"
                column.Width = 55
            Case "THFT"
                column.HeaderText = Name
                column.ToolTipText = "Top Heater Feedback Thermocouple"
                column.Width = 55
            Case "THSO"
                column.HeaderText = Name
                column.ToolTipText = "Top Heater Setpoint Offset % (GUI)"
                column.Width = 55
            Case "BHPOL"
                column.HeaderText = Name
                column.ToolTipText = "Bottom Heater Power Output Limit % (GUI)"
                column.Width = 55
            Case "BHIMP"
                column.HeaderText = Name
                column.ToolTipText = "Bottom Heater Inner Max Power % (GUI)"
                column.Width = 55
            Case "BHOMP"
                column.HeaderText = Name
                column.ToolTipText = "Bottom Heater Outer Max Power % (GUI)"
                column.Width = 55
            Case "Power Output (%)"
                column.HeaderText = "PO"
                column.ToolTipText = Name
                column.Width = 55
            Case "Power Output Limit (%)"
                column.HeaderText = "POL"
                column.ToolTipText = Name
                column.Width = 55
            Case "POL"
                column.HeaderText = Name
                column.ToolTipText = "Power Output Limit % (GUI)"
                column.Width = 55
            Case Else
                ' Only positive indexes are stored in Tag, so a column added with 0 or a negative
                ' index has no Tag.
                If UserThermocoupleIndex > 0 Then
                    column.Tag = UserThermocoupleIndex
                End If
                column.HeaderText = Name
                ' Unknown names size to their header text but never shrink below 65 pixels.
                column.MinimumWidth = 65
                column.AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        End Select

        Dim isColumnVisible As Boolean = True
        ' Only index 0 gets a menu item and a stored visibility. Any other index, negative
        ' included, skips this block and the column stays visible.
        If UserThermocoupleIndex = 0 Then
            ' The item's text is the header text, so the hidden-list key is the abbreviation, such
            ' as "THP", not the full name.
            Dim tsmi As ToolStripMenuItem = CType(Me.ctxmnuColumnHeader.Items.Add(column.HeaderText, Nothing, AddressOf Me.tsmiInfoColumnVisible_Click), ToolStripMenuItem)
            tsmi.Tag = column.Name
            tsmi.ToolTipText = column.ToolTipText

            ' Each header text has its own settings entry, which decides the starting visibility
            ' of that column.
            isColumnVisible = Not UserConfiguration.Singleton.ProfileTableHiddenColumns.Contains(column.HeaderText)
            tsmi.Checked = isColumnVisible
        End If

        'Configure overall column setton
        column.SortMode = DataGridViewColumnSortMode.NotSortable
        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        column.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        column.ReadOnly = True
        ' Visibility is set before the column is added, so a column hidden in settings is never
        ' shown, even briefly.
        column.Visible = isColumnVisible

        ' Columns go into mDataGridView, not the dgvProfileGauges grid built above.
        Me.mDataGridView.Columns.Add(column)
    End Sub
    Private Sub tsmiInfoColumnVisible_Click(sender As Object, e As EventArgs)
        Dim tsmi As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' The item is not set to check on click, so its check state is flipped here by hand.
        tsmi.Checked = Not tsmi.Checked

        ' Tag holds the "col"-prefixed name set in AddTableColumn, which is the key for this
        ' column lookup.
        Me.mDataGridView.Columns(tsmi.Tag.ToString()).Visible = tsmi.Checked

        ' The Contains checks keep the hidden list free of duplicates, so repeated toggles leave
        ' at most one entry per header. The key is the item text, which is the same header text
        ' AddTableColumn looks up when it sets the starting visibility.
        If tsmi.Checked Then
            If UserConfiguration.Singleton.ProfileTableHiddenColumns.Contains(tsmi.Text) Then
                UserConfiguration.Singleton.ProfileTableHiddenColumns.Remove(tsmi.Text)
            End If
        ElseIf Not UserConfiguration.Singleton.ProfileTableHiddenColumns.Contains(tsmi.Text) Then
            UserConfiguration.Singleton.ProfileTableHiddenColumns.Add(tsmi.Text)
        End If

    End Sub

End Class
