' Stands in for the maker's VelmeRel.Controls library: the data grid with selection prevention, the
' combo box with an edit context menu and one level of undo, and the metadata tag menu.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace VelmeRel.Controls

    Public Module DataGridViewExtensions
        ''' <summary>Sets the grid's protected DoubleBuffered property, which stops flicker on redraw.</summary>
        <Extension()>
        Public Sub DoubleBuffered(ByVal Grid As DataGridView, ByVal Value As Boolean)
            GetType(DataGridView).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Grid, Value, Nothing)
        End Sub
    End Module

    ''' <summary>
    ''' DataGridView whose cell selection can be suppressed: Yes hides every selection,
    ''' PreventEntireSelection clears a select-all, Blue shows selections in the usual highlight.
    ''' </summary>
    Public Class AdvancedDataGridView
        Inherits DataGridView

        Public Enum SelectionPreventionValue
            No
            Yes
            Blue
            PreventEntireSelection
        End Enum

        Private mSelectionPrevention As SelectionPreventionValue

        ''' <param name="RememberLayout">Whether widths and sort order are kept between sessions; the
        ''' program always passes False, and this stand-in keeps nothing.</param>
        Public Sub New(ByVal RememberLayout As Boolean)
            AllowUserToAddRows = False
            RowHeadersVisible = False
        End Sub

        Public Property SelectionPrevention As SelectionPreventionValue
            Get
                Return mSelectionPrevention
            End Get
            Set(value As SelectionPreventionValue)
                mSelectionPrevention = value
                Select Case value
                    Case SelectionPreventionValue.Yes
                        ' A selection is drawn like an unselected cell.
                        DefaultCellStyle.SelectionBackColor = DefaultCellStyle.BackColor
                        DefaultCellStyle.SelectionForeColor = DefaultCellStyle.ForeColor
                    Case Else
                        DefaultCellStyle.SelectionBackColor = SystemColors.Highlight
                        DefaultCellStyle.SelectionForeColor = SystemColors.HighlightText
                End Select
                ApplySelectionPrevention()
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(e As EventArgs)
            ApplySelectionPrevention()
            MyBase.OnSelectionChanged(e)
        End Sub

        Private Sub ApplySelectionPrevention()
            Select Case mSelectionPrevention
                Case SelectionPreventionValue.Yes
                    If SelectedCells.Count > 0 Then ClearSelection()
                Case SelectionPreventionValue.PreventEntireSelection
                    Dim all = RowCount * ColumnCount
                    If all > 1 AndAlso SelectedCells.Count = all Then ClearSelection()
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Editable combo box with a context menu: Undo, a separator, then Cut, Copy, Paste, Delete
    ''' and Select All. Callers insert their own items from index 2. SetUndoState records the text
    ''' that Undo brings back.
    ''' </summary>
    Public Class AdvancedCombobox2
        Inherits ComboBox

        Private mUndoText As String
        Private ReadOnly tsmiUndo, tsmiCut, tsmiCopy, tsmiPaste, tsmiDelete, tsmiSelectAll As ToolStripMenuItem
        ' Kept while the menu is open: the combo loses its selection when the menu takes focus.
        Private mSelStart, mSelLength As Integer

        Public Sub New()
            tsmiUndo = New ToolStripMenuItem("Undo", Nothing, Sub() Undo())
            tsmiCut = New ToolStripMenuItem("Cut", Nothing, Sub() CopySelection(True))
            tsmiCopy = New ToolStripMenuItem("Copy", Nothing, Sub() CopySelection(False))
            tsmiPaste = New ToolStripMenuItem("Paste", Nothing, Sub() ReplaceSelection(Clipboard.GetText()))
            tsmiDelete = New ToolStripMenuItem("Delete", Nothing, Sub() ReplaceSelection(String.Empty))
            tsmiSelectAll = New ToolStripMenuItem("Select All", Nothing, Sub() SelectAll())
            ContextMenuStrip = New ContextMenuStrip()
            ContextMenuStrip.Items.AddRange(New ToolStripItem() {tsmiUndo, New ToolStripSeparator(), New ToolStripSeparator(),
                                                                 tsmiCut, tsmiCopy, tsmiPaste, tsmiDelete, New ToolStripSeparator(), tsmiSelectAll})
            AddHandler ContextMenuStrip.Opening, AddressOf ContextMenuStrip_Opening
        End Sub

        Public Sub SetUndoState(ByVal Text As String)
            mUndoText = Text
        End Sub

        Private Sub ContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
            mSelStart = SelectionStart
            mSelLength = SelectionLength
            tsmiUndo.Enabled = mUndoText IsNot Nothing AndAlso mUndoText <> Text
            tsmiCut.Enabled = mSelLength > 0
            tsmiCopy.Enabled = mSelLength > 0
            tsmiDelete.Enabled = mSelLength > 0
            tsmiPaste.Enabled = Clipboard.ContainsText()
        End Sub

        Private Sub Undo()
            Dim current = Text
            Text = mUndoText
            mUndoText = current
        End Sub

        Private Sub CopySelection(ByVal Remove As Boolean)
            If mSelLength = 0 Then Return
            Clipboard.SetText(Text.Substring(mSelStart, mSelLength))
            If Remove Then ReplaceSelection(String.Empty)
        End Sub

        Private Sub ReplaceSelection(ByVal Insert As String)
            SetUndoState(Text)
            Text = Text.Remove(mSelStart, mSelLength).Insert(mSelStart, If(Insert, String.Empty))
            SelectionStart = mSelStart + If(Insert, String.Empty).Length
            SelectionLength = 0
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso ContextMenuStrip IsNot Nothing Then ContextMenuStrip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' "Insert Metadata Tag" menu item for a template box. Each sub-item raises TagSelected with
    ''' its tag text, such as "&lt;LotId&gt;". The *Visible properties choose which tags are offered.
    ''' </summary>
    Public Class MetadataSelector
        Private ReadOnly mControl As ToolStripMenuItem

        Public Event TagSelected(ByVal sender As Object, ByVal TagName As String)

        Public Sub New()
            mControl = New ToolStripMenuItem("Insert Metadata Tag")
            AddHandler mControl.DropDownOpening, Sub() BuildItems()
            BuildItems()
        End Sub

        Public ReadOnly Property Control As ToolStripMenuItem
            Get
                Return mControl
            End Get
        End Property

        Public Property RoiRelatedTagsVisible As Boolean = True
        Public Property SupportsThermalProfiling As Boolean
        Public Property ProfileSecondsAndTempVisible As Boolean
        Public Property TimestampTagVisible As Boolean = True

        ''' <summary>The tags offered with the current settings, in menu order.</summary>
        Public ReadOnly Property Tags As List(Of String)
            Get
                Dim list As New List(Of String) From {"<TestId>", "<LotId>", "<OperatorId>", "<ProductId>", "<SerialNumberId>"}
                If RoiRelatedTagsVisible Then list.AddRange({"<RoiName>", "<GroupName>"})
                If TimestampTagVisible Then list.Add("<Timestamp>")
                If SupportsThermalProfiling Then
                    list.AddRange({"<ProfileStartTimestamp>", "<ProfileRuntime>", "<TemperatureReading>", "<TemperatureNominal>", "<TemperatureSetpoint>"})
                    If ProfileSecondsAndTempVisible Then list.Add("<ProfileSecondsAndTemp>")
                End If
                Return list
            End Get
        End Property

        Private Sub BuildItems()
            mControl.DropDownItems.Clear()
            For Each tag In Tags
                Dim t = tag
                mControl.DropDownItems.Add(New ToolStripMenuItem(t, Nothing, Sub() RaiseEvent TagSelected(Me, t)))
            Next
        End Sub
    End Class

End Namespace
