' Builds the autosave output section of a settings form in code and checks the chosen settings
' before a run. The section holds a data-file selector, a Test Id box, filename and output-path
' template combo boxes with metadata-tag menus, and a browse button, plus optional image,
' gauge-table and RTA sub-controls. Configure switches the mode and the thermal-profiling state,
' which rewrites the default templates and the "<Default...>" entries whose item positions must
' match the defaults lists. Panel places the controls either inside a group box or directly on the
' panel, and rebuilds them only when the layout or a sub-control changes. Validate needs Metadata
' and the matching recipe property set first; it fills the path template, generates every output
' filename and throws a readable exception at the first problem.
Imports System.Text.RegularExpressions
Imports WK.Libraries.BetterFolderBrowserNS
Imports System.IO
Imports VelmeRel.Controls
Imports VelmeRel.Recipe
Imports Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog
Imports VelmeRel.Utility
Imports VelmeRel.AtalasoftSupport.RecipeTool

Partial Public Class AutosaveSettings
  Implements IDisposable

  ''' <summary>
  ''' Thrown by Validate only after every other check has passed, when matching data files already
  ''' exist under the output path, so a caller can tell this case apart from a plain validation
  ''' failure.
  ''' </summary>
  Class PossibleToOverwriteExistingOutputFileException
    Inherits Exception

    Public Sub New(Message As String)
      MyBase.New(Message)
    End Sub

  End Class

  ''' <summary>
  ''' Sets where Panel places the controls: GroupboxOnPanel puts them inside grpOutputSettings,
  ''' which then sits on mPanel, and PanelOnly puts them straight on mPanel. PreviousLayout also
  ''' holds -1 (nothing laid out yet) and 100 (a sub-control changed); neither is a member, so
  ''' either one makes Panel rebuild.
  ''' </summary>
  Public Enum LayoutValue
    GroupboxOnPanel = 0
    PanelOnly
  End Enum

  Private myToolTip As ToolTip
  Private btnMetadata As Button

  ' controls
  Private mDataFileSelector As DataFileSelector
  Private lblTestId As Label
  Private cmbTestId As AdvancedCombobox2
  ''' <summary>
  ''' Backing value for TestIdVisible. When it is False, Validate skips the Test Id checks and
  ''' leaves TestId out of the path tags, and SetControlLocations pulls the rows below up by 38
  ''' pixels.
  ''' </summary>
  Private mTestIdVisible As Boolean

  Private lblFilenameTemplate As Label
  Private cmbFilenameTemplate As AdvancedCombobox2
  Private mFilenameMetadataSelector As MetadataSelector

  Private btnBrowseForOutputPath As Button
  Private cmbOutputPathTemplate As AdvancedCombobox2
  Private mPathMetadataSelector As MetadataSelector
  Private lblOutputPathTemplate As Label
  ''' <summary>
  ''' Sized to the width of the output path combo box; SetControlLocations places it just under that
  ''' box, and the later rows measure their positions from its bottom.
  ''' </summary>
  Private lblEvalutedPathTemplate As Label
  Private mPanel As Panel
  Private grpOutputSettings As GroupBox
  ''' <summary>
  ''' Holds the last layout passed to Panel. It is -1 before the first call and 100 after
  ''' ImageFilesToSave, RtaSettings or GaugeResultsTableCheckboxVisible changes; any value other
  ''' than the requested layout makes Panel rebuild.
  ''' </summary>
  Private PreviousLayout As LayoutValue

  ''' <summary>
  ''' Parameterless delegate used to post the combo reset methods through mPanel.BeginInvoke.
  ''' </summary>
  Delegate Sub ComboDelegate()

  ''' <summary>
  ''' Selects the behaviour of Configure and Validate. DIC disables the metadata controls and the
  ''' gauge-table checkbox, drops &lt;RoiName&gt; from the default filename template and lifts the
  ''' rule that the filename must contain &lt;RoiName&gt;. Here Standard and DFP differ only in the
  ''' value passed on to DataFileSelector.Mode.
  ''' </summary>
  Enum ModeValue
    Standard = 0
    DFP = 1
    DIC = 2
  End Enum

  ''' <summary>
  ''' Creates every control and wires its handlers; nothing is placed on a container until Panel is
  ''' first read. Each template combo box starts with a single "&lt;Default&gt;" item at index 0,
  ''' whose text is swapped for the matching entry of its defaults list when picked, so list index
  ''' and item index stay aligned.
  ''' </summary>
  Public Sub New()
    ' The tag list starts from AnalysisRecipe.TemplateVariables(True); Configure later swaps
    ' <Timestamp> in this list for the profile tags.
    mTemplateVariables = AnalysisRecipe.TemplateVariables(True)
    ' mDefaultFilenameTemplate2 is Shared, so every new instance writes the same initial value to
    ' it. Configure never changes it, so the shared DefaultFilenameTemplate property keeps
    ' returning the non-thermal template.
    mDefaultFilenameTemplate2 = "<TestId>_<RoiName>"
    mDefaultFilenameTemplate = New List(Of String) From {mDefaultFilenameTemplate2}
    ' The default output path is the user's Personal (Documents) folder followed by a <Timestamp>
    ' folder.
    mDefaultOutputPathTemplate2 = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\<Timestamp>"
    mDefaultOutputPathTemplate = New List(Of String) From {mDefaultOutputPathTemplate2}
    ' -1 tells Panel that no layout has been applied yet, so its first call skips removing
    ' controls.
    PreviousLayout = -1
    myToolTip = New ToolTip

    btnMetadata = New Button
    With btnMetadata
      AddHandler .Click, AddressOf btnMetadata_Click
      .Width = 77
      .Text = "Metadata..."
    End With

    mDataFileSelector = New DataFileSelector
    lblTestId = New Label With {.AutoSize = True, .Text = "Test Id"}

    cmbTestId = New AdvancedCombobox2
    With cmbTestId
      .Width = 268
      AddHandler .DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
    End With
    mTestIdVisible = True

    ' This location is provisional; SetControlLocations recomputes it whenever Panel lays the
    ' controls out.
    lblFilenameTemplate = New Label With
    {
      .AutoSize = True,
      .Location = New Point(26, mDataFileSelector.Control.Bottom + 14),
      .Name = "lblFilenameTemplate",
      .Text = "Filename Template"
    }

    cmbFilenameTemplate = New AdvancedCombobox2
    With cmbFilenameTemplate
      ' With one default template this allows 9 drop-down items. Configure recomputes it as the
      ' defaults count + 8, and ImportCustomFilenameTemplates stops adding entries once the item
      ' count reaches this limit.
      .MaxDropDownItems = mDefaultFilenameTemplate.Count + 8
      .TabIndex = 30
      AddHandler .SelectionChangeCommitted, AddressOf cmbFilenameTemplate_SelectionChangeCommitted
      AddHandler .DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
      ' The Opening handler enables the metadata submenu only where CanInsertTag accepts the caret
      ' or the current selection.
      AddHandler .ContextMenuStrip.Opening, AddressOf cmbFilenameTemplate_ContextMenuStrip_Opening
      .Location = New Point(lblFilenameTemplate.Right + 3, lblFilenameTemplate.Top - 3)
      .Name = "cmbFilenameTemplate"
      .Width = 268
      .Items.Add("<Default>")
    End With

    mFilenameMetadataSelector = New MetadataSelector
    AddHandler mFilenameMetadataSelector.TagSelected, AddressOf mFilenameMetadataSelector_TagSelected
    ' Inserted at position 2 of the combo box's own context menu. Tags chosen there arrive through
    ' TagSelected and are spliced into the text at the caret.
    cmbFilenameTemplate.ContextMenuStrip.Items.Insert(2, mFilenameMetadataSelector.Control)

    lblOutputPathTemplate = New Label With
    {
      .AutoSize = True,
      .Name = "lblOutputPathTemplate",
      .Text = "Output Path Template"
    }

    cmbOutputPathTemplate = New AdvancedCombobox2
    With cmbOutputPathTemplate
      .TabIndex = 31
      .MaxDropDownItems = 9
      AddHandler .SelectionChangeCommitted, AddressOf cmbOutputPathTemplate_SelectionChangeCommitted
      AddHandler .DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
      AddHandler .ContextMenuStrip.Opening, AddressOf cmbOutputPathTemplate_ContextMenuStrip_Opening
      .Name = "cmbOutputPathTemplate"
      .Width = 268
      .Items.Add("<Default>")
    End With

    mPathMetadataSelector = New MetadataSelector
    ' ROI-related tags are hidden for the output path, which Validate fills only with TestId,
    ' OperatorId and the timestamp.
    mPathMetadataSelector.RoiRelatedTagsVisible = False
    AddHandler mPathMetadataSelector.TagSelected, AddressOf mPathMetadataSelector_TagSelected
    cmbOutputPathTemplate.ContextMenuStrip.Items.Insert(2, mPathMetadataSelector.Control)

    ' <Timestamp> belongs to the non-thermal tag set; Configure removes it and adds the two
    ' profile tags when thermal profiling is turned on.
    mTemplateVariables.Add("<Timestamp>")

    btnBrowseForOutputPath = New Button
    With btnBrowseForOutputPath
      .TabIndex = 31
      AddHandler .Click, AddressOf btnBrowseForOutputPath_Click
      .Margin = New Padding(2)
      .Name = "btnBrowseForOutputPath"
      .AutoSize = True
      .AutoSizeMode = AutoSizeMode.GrowAndShrink
      .Text = "..."
    End With
    myToolTip.SetToolTip(btnBrowseForOutputPath, "Browse For Output Path")

    lblEvalutedPathTemplate = New Label With {.Width = cmbOutputPathTemplate.Width}

    mPanel = New Panel
    AddHandler mPanel.EnabledChanged, AddressOf mPanel_EnabledChanged

    grpOutputSettings = New GroupBox With
    {
      .Text = "Output Settings"
    }

    ' Shows the first default template as text rather than selecting the "<Default>" item, so the
    ' user sees the real template and can edit it.
    cmbFilenameTemplate.Text = mDefaultFilenameTemplate(0)
    cmbOutputPathTemplate.Text = mDefaultOutputPathTemplate(0)

    ' The checkbox's visibility is applied from mGaugeResultsTableCheckboxVisible during layout,
    ' and its Enabled state is set by Configure.
    chkGaugeResultsTable = New CheckBox With {.Text = "Gauge Results Table (txt)", .AutoSize = True}
  End Sub

  ''' <summary>
  ''' Exposes the group box to callers; it holds the controls only after Panel has been read with
  ''' GroupboxOnPanel.
  ''' </summary>
  Public ReadOnly Property OutputSettingsGroupbox As GroupBox
    Get
      If grpOutputSettings Is Nothing Then
        Return Nothing
      Else
        Return grpOutputSettings
      End If
    End Get
  End Property

  ''' <summary>
  ''' Shared copy of the first non-thermal default filename template. Every constructor writes it
  ''' and DefaultFilenameTemplate reads it; Configure edits only the per-instance list.
  ''' </summary>
  Private Shared mDefaultFilenameTemplate2 As String
  ''' <summary>
  ''' Per-instance default filename templates. Entry i matches item i of cmbFilenameTemplate, whose
  ''' first items are the "&lt;Default...&gt;" placeholders; Configure grows the list to three
  ''' entries in thermal, non-DIC mode.
  ''' </summary>
  Private mDefaultFilenameTemplate As List(Of String)

  ''' <summary>
  ''' Shared copy of the initial default output path. Configure changes only element 0 of the
  ''' per-instance list, so DefaultOutputPathTemplate keeps returning the Personal folder plus
  ''' "\&lt;Timestamp&gt;".
  ''' </summary>
  Private Shared mDefaultOutputPathTemplate2 As String
  ''' <summary>
  ''' Per-instance default output paths; only element 0 is ever set, matching the single
  ''' "&lt;Default&gt;" item of cmbOutputPathTemplate.
  ''' </summary>
  Private mDefaultOutputPathTemplate As List(Of String)

  Public Shared ReadOnly Property DefaultFilenameTemplate As String
    Get
      Return mDefaultFilenameTemplate2
    End Get
  End Property

  Public Shared ReadOnly Property DefaultOutputPathTemplate As String
    Get
      Return mDefaultOutputPathTemplate2
    End Get
  End Property

  ''' <summary>
  ''' Copies the panel's Enabled state to the group box, then repaints both. This also keeps the two
  ''' in step in the PanelOnly layout, where the group box isn't a child of the panel.
  ''' </summary>
  Private Sub mPanel_EnabledChanged(sender As Object, e As EventArgs)
    grpOutputSettings.Enabled = mPanel.Enabled
    mPanel.Refresh()
    grpOutputSettings.Refresh()
  End Sub


  ''' <summary>
  ''' Runs before the combo's context menu opens. With no selection, CanInsertTag tests the caret
  ''' position; with a selection, it tests the span from the selection's start to its end. When
  ''' CanInsertTag refuses, the tooltip gives the reason.
  ''' </summary>
  Private Sub cmbFilenameTemplate_ContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
    If cmbFilenameTemplate.SelectionLength = 0 Then
      mFilenameMetadataSelector.Control.Enabled = Me.cmbFilenameTemplate.Text.CanInsertTag(Me.cmbFilenameTemplate.SelectionStart)
    Else
      mFilenameMetadataSelector.Control.Enabled = Me.cmbFilenameTemplate.Text.CanInsertTag(Me.cmbFilenameTemplate.SelectionStart, (Me.cmbFilenameTemplate.SelectionStart + Me.cmbFilenameTemplate.SelectionLength))
    End If

    If Not mFilenameMetadataSelector.Control.Enabled Then
      mFilenameMetadataSelector.Control.ToolTipText = "A metadata tag can't be inserted inside an existing tag."
    Else
      mFilenameMetadataSelector.Control.ToolTipText = String.Empty
    End If
  End Sub

  ''' <summary>
  ''' Picking a "&lt;Default...&gt;" entry would leave its placeholder text in the box. The reset is
  ''' posted with BeginInvoke so that it runs after the ComboBox has finished applying the selected
  ''' item's text, which would otherwise overwrite it. Custom entries stay as picked.
  ''' </summary>
  Private Sub cmbFilenameTemplate_SelectionChangeCommitted(sender As Object, e As EventArgs)
    If cmbFilenameTemplate.SelectedItem.ToString().ToLower().StartsWith("<default") Then
      mPanel.BeginInvoke(New ComboDelegate(AddressOf ResetFilenameTemplateComboBox))
    End If
  End Sub

  ''' <summary>
  ''' Relies on item index i holding the placeholder for mDefaultFilenameTemplate(i). For example,
  ''' in thermal, non-DIC mode, picking index 2, "&lt;Default: Organize By Temperature&gt;", puts
  ''' "&lt;ProfileSecondsAndTemp&gt;\&lt;TestId&gt;_&lt;RoiName&gt;_&lt;ProfileSecondsAndTemp&gt;"
  ''' in the box. The index is read before SelectedIndex is cleared.
  ''' </summary>
  Private Sub ResetFilenameTemplateComboBox()
    Dim SelectionIndex As Integer = cmbFilenameTemplate.SelectedIndex
    With cmbFilenameTemplate
      ' Clearing the selection first detaches the box from the placeholder item, so the Text
      ' assigned next stands as free text.
      .SelectedIndex = -1
      .Text = mDefaultFilenameTemplate(SelectionIndex)
      .Focus()
      .SelectionLength = 0
    End With
  End Sub


  ''' <summary>
  ''' Same check as for the filename menu, applied to the output path combo and its metadata
  ''' submenu.
  ''' </summary>
  Private Sub cmbOutputPathTemplate_ContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
    If cmbOutputPathTemplate.SelectionLength = 0 Then
      mPathMetadataSelector.Control.Enabled = Me.cmbOutputPathTemplate.Text.CanInsertTag(Me.cmbOutputPathTemplate.SelectionStart)
    Else
      mPathMetadataSelector.Control.Enabled = Me.cmbOutputPathTemplate.Text.CanInsertTag(Me.cmbOutputPathTemplate.SelectionStart, (Me.cmbOutputPathTemplate.SelectionStart + Me.cmbOutputPathTemplate.SelectionLength))
    End If

    If Not mPathMetadataSelector.Control.Enabled Then
      mPathMetadataSelector.Control.ToolTipText = "A metadata tag can't be inserted inside an existing tag."
    Else
      mPathMetadataSelector.Control.ToolTipText = String.Empty
    End If
  End Sub

  ''' <summary>
  ''' Same deferred reset as for the filename template, here for the output path.
  ''' </summary>
  Private Sub cmbOutputPathTemplate_SelectionChangeCommitted(sender As Object, e As EventArgs)
    If cmbOutputPathTemplate.SelectedItem.ToString().ToLower().StartsWith("<default") Then
      mPanel.BeginInvoke(New ComboDelegate(AddressOf ResetOutputPathTemplateComboBox))
    End If
  End Sub

  ''' <summary>
  ''' Only index 0 exists in mDefaultOutputPathTemplate, so this relies on the single
  ''' "&lt;Default&gt;" item staying at index 0.
  ''' </summary>
  Private Sub ResetOutputPathTemplateComboBox()
    Dim SelectionIndex As Integer = cmbOutputPathTemplate.SelectedIndex
    With cmbOutputPathTemplate
      .SelectedIndex = -1
      .Text = mDefaultOutputPathTemplate(SelectionIndex)
      .Focus()
      .SelectionLength = 0
    End With
  End Sub

  ''' <summary>
  ''' False when the current filename template equals any default. Both sides are compared
  ''' case-insensitively, the current one trimmed, after &lt;ProfileSecondsAndTemp&gt; has been
  ''' expanded on both. For example, "&lt;testid&gt;_&lt;roiname&gt; " matches the default
  ''' "&lt;TestId&gt;_&lt;RoiName&gt;" and gives False.
  ''' </summary>
  Public ReadOnly Property FilenameTemplateIsCustom As Boolean
    Get
      Dim s As String
      For Each temp In mDefaultFilenameTemplate
        s = Regex.Replace(temp, "<ProfileSecondsAndTemp>", _
                          "<ProfileRuntime:D5>s(<TemperatureReading:F0>C)", RegexOptions.IgnoreCase)
        If FilenameTemplate.Trim.ToLower = s.ToLower Then
          Return Not True
        End If
      Next

      Return Not False
    End Get
  End Property

  ''' <summary>
  ''' Compares the output path text, trimmed and ignoring case, with the Personal folder plus
  ''' "\&lt;Timestamp&gt;"; returns False on a match and True otherwise.
  ''' </summary>
  Public ReadOnly Property OutputPathTemplateIsCustom As Boolean
    Get
      Dim s As String = ""
      s = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\<Timestamp>"
      If cmbOutputPathTemplate.Text.Trim.ToLower = s.ToLower Then
        Return Not True
      End If

      Return Not False
    End Get
  End Property

  ''' <summary>
  ''' Adds format specifiers to bare profile tags in any letter case: &lt;ProfileRuntime&gt; becomes
  ''' &lt;ProfileRuntime:D5&gt;, and the three temperature tags get :F0. Tags that already carry a
  ''' specifier are left alone, because each pattern requires "&gt;" right after the name. Blank or
  ''' Nothing input is returned as given.
  ''' </summary>
  Public Shared Function FormatProfileRuntimeAndTemperatureMetadataTags(ByVal Template As String) As String
    Dim s As String = Template
    If String.IsNullOrWhiteSpace(s) Then
      Return s
    Else
      s = Regex.Replace(s, "<ProfileRuntime>", _
              "<ProfileRuntime:D5>", RegexOptions.IgnoreCase)
      s = Regex.Replace(s, "<TemperatureReading>", _
                "<TemperatureReading:F0>", RegexOptions.IgnoreCase)
      s = Regex.Replace(s, "<TemperatureNominal>", _
                "<TemperatureNominal:F0>", RegexOptions.IgnoreCase)
      s = Regex.Replace(s, "<TemperatureSetpoint>", _
                "<TemperatureSetpoint:F0>", RegexOptions.IgnoreCase)
      Return s
    End If
  End Function

  ''' <summary>
  ''' The box shows the short &lt;ProfileSecondsAndTemp&gt; tag. The getter expands it to
  ''' "&lt;ProfileRuntime:D5&gt;s(&lt;TemperatureReading:F0&gt;C)", and the setter folds that exact
  ''' expansion back, with the parentheses escaped in the pattern. For example, setting
  ''' "&lt;TestId&gt;_&lt;ProfileRuntime:D5&gt;s(&lt;TemperatureReading:F0&gt;C)" shows
  ''' "&lt;TestId&gt;_&lt;ProfileSecondsAndTemp&gt;".
  ''' </summary>
  Public Property FilenameTemplate As String
    Get
      Return Regex.Replace(cmbFilenameTemplate.Text, "<ProfileSecondsAndTemp>", _
                           "<ProfileRuntime:D5>s(<TemperatureReading:F0>C)", RegexOptions.IgnoreCase)
    End Get
    Set(value As String)
      Dim FormattedName As String = value
      FormattedName = Regex.Replace(FormattedName, "<ProfileRuntime:D5>s\(<TemperatureReading:F0>C\)", _
                             "<ProfileSecondsAndTemp>", RegexOptions.IgnoreCase)
      cmbFilenameTemplate.Text = FormattedName
    End Set
  End Property

  ''' <summary>
  ''' The getter trims the text. The setter rejects blank or Nothing input with an exception and
  ''' stores the trimmed value.
  ''' </summary>
  Public Property OutputPathTemplate As String
    Get
      Return cmbOutputPathTemplate.Text.Trim
    End Get
    Set(value As String)
      If String.IsNullOrWhiteSpace(value) Then
        Throw New Exception("OutputPathTemplate cannot be null.")
      End If
      cmbOutputPathTemplate.Text = value.Trim
    End Set
  End Property

  ''' <summary>
  ''' A Nothing or empty list leaves the current items untouched. Otherwise the list replaces the
  ''' items: each entry is trimmed and passed through RemoveNonPrintableASCII, and entries left
  ''' blank are skipped. The box's text isn't changed.
  ''' </summary>
  Public Sub ImportTestIds(ByVal TestIds As List(Of String))
    If TestIds Is Nothing OrElse TestIds.Count = 0 Then
      Exit Sub
    End If

    cmbTestId.Items.Clear()
    Dim s As String
    For Each t In TestIds
      s = t.Trim.RemoveNonPrintableASCII
      If Not String.IsNullOrWhiteSpace(s) Then
        cmbTestId.Items.Add(s)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Replaces the custom entries of the filename drop-down, keeping the "&lt;Default...&gt;" items,
  ''' and selects the first usable template. Throws on Nothing or an empty list; blank entries are
  ''' skipped.
  ''' </summary>
  Public Sub ImportCustomFilenameTemplates(ByVal Templates As List(Of String))
    If Templates Is Nothing OrElse Templates.Count = 0 Then
      Throw New Exception("Templates list cannot be empty.")
    End If

    ' Indices are collected in ascending order and removed in reverse, so each RemoveAt leaves the
    ' indices still to be removed unchanged.
    Dim RemoveList As New List(Of Integer)
    For i As Integer = 0 To cmbFilenameTemplate.Items.Count - 1
      If cmbFilenameTemplate.Items(i).tolower.startswith("<default") = False Then
        RemoveList.Add(i)
      End If
    Next

    If RemoveList.Count > 0 Then
      RemoveList.Reverse()
      For i As Integer = 0 To RemoveList.Count - 1
        cmbFilenameTemplate.Items.RemoveAt(RemoveList(i))
      Next
    End If

    Dim DefaultIndex As Integer
    Dim TemplateIndex As Integer = -1
    Dim format As String
    ' Example with one default and MaxDropDownItems at 9: templates {"<TestId>_<RoiName>",
    ' "A_<RoiName>"} give items {"<Default>", "A_<RoiName>"}. The first template matched default
    ' 0, so TemplateIndex is 0 and the box shows "<TestId>_<RoiName>". At most 8 custom entries
    ' fit beside the one default.
    For t As Integer = 0 To Templates.Count - 1
      format = Templates(t)
      If String.IsNullOrWhiteSpace(format) Then
        Continue For
      End If

      ' there's only enough room for the default template plus templates
      If cmbFilenameTemplate.Items.Count >= cmbFilenameTemplate.MaxDropDownItems Then
        Exit For
      End If

      ' Stored templates carry the expanded profile tag; folding it back lets a saved default
      ' compare equal to the matching default entry.
      format = Regex.Replace(format, "<ProfileRuntime:D5>s\(<TemperatureReading:F0>C\)", _
                                    "<ProfileSecondsAndTemp>", RegexOptions.IgnoreCase)

      ' A template equal to a default, ignoring case, isn't added again. It only points
      ' TemplateIndex at that default's item, which works because default item i sits at index i.
      DefaultIndex = mDefaultFilenameTemplate.FindIndex(Function(x)
                                                 Return x.ToLower = format.ToLower
                                               End Function)
      If DefaultIndex < 0 Then
        cmbFilenameTemplate.Items.Add(format)
        ' Only the first usable template sets TemplateIndex, so the selection follows list order
        ' rather than the last entry added.
        If TemplateIndex < 0 Then
          TemplateIndex = cmbFilenameTemplate.Items.Count - 1
        End If
      Else
        If TemplateIndex < 0 Then
          TemplateIndex = DefaultIndex
        End If
      End If
    Next

    ' If every entry was blank, TemplateIndex stays -1 and the selection is cleared.
    cmbFilenameTemplate.SelectedIndex = TemplateIndex
    ' A selected placeholder is replaced by the real default text, as the reset methods do after a
    ' user pick.
    If cmbFilenameTemplate.SelectedItem IsNot Nothing AndAlso cmbFilenameTemplate.SelectedItem.ToString().ToLower().StartsWith("<default") Then
      cmbFilenameTemplate.Text = mDefaultFilenameTemplate(TemplateIndex)
    End If
  End Sub

  ''' <summary>
  ''' Same procedure as ImportCustomFilenameTemplates, applied to the output path box and without
  ''' folding the profile tag. With MaxDropDownItems at 9 and one default item, up to 8 custom paths
  ''' are added.
  ''' </summary>
  Public Sub ImportCustomOutputPathTemplates(ByVal Templates As List(Of String))
    If Templates Is Nothing OrElse Templates.Count = 0 Then
      Throw New Exception("Templates list cannot be empty.")
    End If

    Dim RemoveList As New List(Of Integer)
    For i As Integer = 0 To cmbOutputPathTemplate.Items.Count - 1
      If cmbOutputPathTemplate.Items(i).tolower.startswith("<default") = False Then
        RemoveList.Add(i)
      End If
    Next

    If RemoveList.Count > 0 Then
      RemoveList.Reverse()
      For i As Integer = 0 To RemoveList.Count - 1
        cmbOutputPathTemplate.Items.RemoveAt(RemoveList(i))
      Next
    End If

    Dim DefaultIndex As Integer
    Dim TemplateIndex As Integer = -1
    Dim format As String
    For t As Integer = 0 To Templates.Count - 1
      format = Templates(t)
      If String.IsNullOrWhiteSpace(format) Then
        Continue For
      End If

      ' there's only enough room for the default template plus templates
      If cmbOutputPathTemplate.Items.Count >= cmbOutputPathTemplate.MaxDropDownItems Then
        Exit For
      End If

      DefaultIndex = mDefaultOutputPathTemplate.FindIndex(Function(x)
                                                            Return x.ToLower = format.ToLower
                                                          End Function)
      If DefaultIndex < 0 Then
        cmbOutputPathTemplate.Items.Add(format)
        If TemplateIndex < 0 Then
          TemplateIndex = cmbOutputPathTemplate.Items.Count - 1
        End If
      Else
        If TemplateIndex < 0 Then
          TemplateIndex = DefaultIndex
        End If
      End If
    Next

    cmbOutputPathTemplate.SelectedIndex = TemplateIndex
    If cmbOutputPathTemplate.SelectedItem IsNot Nothing AndAlso cmbOutputPathTemplate.SelectedItem.ToString().ToLower().StartsWith("<default") Then
      cmbOutputPathTemplate.Text = mDefaultOutputPathTemplate(TemplateIndex)
    End If
  End Sub

  Private mMode As ModeValue

  Public ReadOnly Property Mode() As ModeValue
    Get
      Return mMode
    End Get
  End Property

  ''' <summary>
  ''' The single-argument overloads keep the other setting at its current value and forward to the
  ''' full version.
  ''' </summary>
  Public Sub Configure(ByVal Mode As ModeValue)
    Configure(Mode, mThermalProfilerSupport)
  End Sub

  Public Sub Configure(ByVal ThermalProfilerSupport As Boolean)
    Configure(mMode, ThermalProfilerSupport)
  End Sub

  ''' <summary>
  ''' Does nothing unless the mode or the thermal flag differs from the stored value. A new instance
  ''' starts as Standard without thermal support, so Configure(Standard, False) on it changes
  ''' nothing. On a change, it updates the control states, swaps the default templates and the tag
  ''' set, and resets both template boxes to their first default, discarding any edited text.
  ''' </summary>
  Public Sub Configure(ByVal Mode As ModeValue, ByVal ThermalProfilerSupport As Boolean)
    If mMode <> Mode Or mThermalProfilerSupport <> ThermalProfilerSupport Then
      mMode = Mode
      mDataFileSelector.Mode = mMode
      ' DIC turns off both metadata submenus, the Metadata button and the gauge-table checkbox;
      ' the other modes turn them back on.
      If mMode = ModeValue.DIC Then
        btnMetadata.Enabled = False
        mFilenameMetadataSelector.Control.Enabled = False
        mPathMetadataSelector.Control.Enabled = False
        chkGaugeResultsTable.Enabled = False
      Else
        btnMetadata.Enabled = True
        mFilenameMetadataSelector.Control.Enabled = True
        mPathMetadataSelector.Control.Enabled = True
        chkGaugeResultsTable.Enabled = True
      End If

      mFilenameMetadataSelector.SupportsThermalProfiling = ThermalProfilerSupport
      mPathMetadataSelector.SupportsThermalProfiling = ThermalProfilerSupport
      If ThermalProfilerSupport Then
        mFilenameMetadataSelector.ProfileSecondsAndTempVisible = True
      End If
      ' Each change made here hides the timestamp tag from the filename menu.
      mFilenameMetadataSelector.TimestampTagVisible = False

      ' Turning thermal profiling on. In non-DIC mode the defaults become three templates, and two
      ' placeholders are inserted at items 1 and 2 so that item i keeps matching default i. In DIC
      ' mode only the first default changes.
      If ThermalProfilerSupport And Not mThermalProfilerSupport Then
        ' change to Thermal Profiling mode
        mThermalProfilerSupport = True
        If mMode <> ModeValue.DIC Then
          mDefaultFilenameTemplate(0) = "<TestId>_<RoiName>_<ProfileSecondsAndTemp>"
          mDefaultFilenameTemplate.Add("<RoiName>\<TestId>_<RoiName>_<ProfileSecondsAndTemp>")
          mDefaultFilenameTemplate.Add("<ProfileSecondsAndTemp>\<TestId>_<RoiName>_<ProfileSecondsAndTemp>")

          ' Inserting at 1 and 2 puts the placeholders ahead of any custom templates; Add is used
          ' when no item yet sits at that position.
          If cmbFilenameTemplate.Items.Count > 1 Then
            cmbFilenameTemplate.Items.Insert(1, "<Default: Organize By Roi>")
          Else
            cmbFilenameTemplate.Items.Add("<Default: Organize By Roi>")
          End If
          If cmbFilenameTemplate.Items.Count > 2 Then
            cmbFilenameTemplate.Items.Insert(2, "<Default: Organize By Temperature>")
          Else
            cmbFilenameTemplate.Items.Add("<Default: Organize By Temperature>")
          End If
        Else
          mDefaultFilenameTemplate(0) = "<TestId>_<ProfileSecondsAndTemp>"
        End If

        ' The thermal default path uses <ProfileStartTimestamp>, the key Validate fills in thermal
        ' mode, instead of <Timestamp>.
        mDefaultOutputPathTemplate(0) = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Profile<ProfileStartTimestamp>"

        ' Swaps the tag list to the thermal set: <Timestamp> out, <ProfileSecondsAndTemp> and
        ' <ProfileStartTimestamp> in. Each step is guarded, so a repeat neither duplicates nor
        ' fails.
        If mTemplateVariables.Contains("<Timestamp>") Then
          mTemplateVariables.Remove("<Timestamp>")
        End If
        If Not mTemplateVariables.Contains("<ProfileSecondsAndTemp>") Then
          mTemplateVariables.Add("<ProfileSecondsAndTemp>")
        End If
        If Not mTemplateVariables.Contains("<ProfileStartTimestamp>") Then
          mTemplateVariables.Add("<ProfileStartTimestamp>")
        End If
      ElseIf Not ThermalProfilerSupport And mThermalProfilerSupport Then
        ' change to Non-Thermal Profiling mode
        mThermalProfilerSupport = False
        ' Turning thermal off reverses the tag swap. Outside DIC, it also removes the two extra
        ' defaults and their placeholders, leaving one default and the "<Default>" item.
        If Not mTemplateVariables.Contains("<Timestamp>") Then
          mTemplateVariables.Add("<Timestamp>")
        End If
        If mTemplateVariables.Contains("<ProfileSecondsAndTemp>") Then
          mTemplateVariables.Remove("<ProfileSecondsAndTemp>")
        End If
        If mTemplateVariables.Contains("<ProfileStartTimestamp>") Then
          mTemplateVariables.Remove("<ProfileStartTimestamp>")
        End If

        If mMode <> ModeValue.DIC Then
          mDefaultFilenameTemplate(0) = "<TestId>_<RoiName>"
          mDefaultFilenameTemplate.Remove("<RoiName>\<TestId>_<RoiName>_<ProfileSecondsAndTemp>")
          mDefaultFilenameTemplate.Remove("<ProfileSecondsAndTemp>\<TestId>_<RoiName>_<ProfileSecondsAndTemp>")
          cmbFilenameTemplate.Items.Remove("<Default: Organize By Roi>")
          cmbFilenameTemplate.Items.Remove("<Default: Organize By Temperature>")
        Else
          mDefaultFilenameTemplate(0) = "<TestId>"
        End If

        mDefaultOutputPathTemplate(0) = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\<Timestamp>"
      End If

      ' Brings the first default into line with the mode, whichever path led here. For example,
      ' DIC turns "<TestId>_<RoiName>_<ProfileSecondsAndTemp>" into
      ' "<TestId>_<ProfileSecondsAndTemp>", and leaving DIC turns "<TestId>" back into
      ' "<TestId>_<RoiName>".
      If mMode = ModeValue.DIC Then
        If mDefaultFilenameTemplate(0).StartsWith("<TestId>_<RoiName>") Then
          mDefaultFilenameTemplate(0) = mDefaultFilenameTemplate(0).Replace("_<RoiName>", String.Empty)
        End If
      Else
        If Not mDefaultFilenameTemplate(0).StartsWith("<TestId>_<RoiName>") Then
          mDefaultFilenameTemplate(0) = mDefaultFilenameTemplate(0).Replace("<TestId>", "<TestId>_<RoiName>")
        End If
      End If

      cmbFilenameTemplate.Text = mDefaultFilenameTemplate(0)
      ' MaxDropDownItems tracks the defaults count: 1 + 8 = 9 normally, and 3 + 8 = 11 with the
      ' thermal, non-DIC defaults.
      cmbFilenameTemplate.MaxDropDownItems = mDefaultFilenameTemplate.Count + 8
      cmbOutputPathTemplate.Text = mDefaultOutputPathTemplate(0)
    End If
  End Sub

  ''' <summary>
  ''' Stores a new zenvetra_recipe built from value, and Validate edits that stored one. At least one
  ''' ProfileAcq is required because validation iterates them.
  ''' </summary>
  Public WriteOnly Property AkxRecipeForValidation As akx_recipe
    Set(value As akx_recipe)
      ' Validate reads this recipe only when thermal profiling is on, for both the output path and
      ' the filenames.
      If value Is Nothing Then
        Throw New Exception("ZenvetraRecipeForValidation cannot be null.")
      End If

      If value.ProfileAcq Is Nothing OrElse value.ProfileAcq.Count = 0 Then
        Throw New Exception("ZenvetraRecipeForValidation must contain at least 1 ProfileAcq.")
      End If

      mZenvetraRecipeForValidation = New akx_recipe(value, AnalysisRecipeBase.CopyFilter.Everything)
    End Set
  End Property

  ''' <summary>
  ''' Validate uses this recipe when thermal profiling is off, to fill the output path and generate
  ''' the filenames, so it must be set before Validate runs in that state.
  ''' </summary>
  Public WriteOnly Property AnalysisRecipeForValidation As AnalysisRecipe
    Set(value As AnalysisRecipe)
      If value Is Nothing Then
        Throw New Exception("AnalysisRecipeForValidation cannot be null.")
      End If

      mAnalysisRecipeForValidation = value
      mAnalysisRecipeForValidation = New AnalysisRecipe(value, AnalysisRecipeBase.CopyFilter.Everything)
    End Set
  End Property

  Private mThermalProfilerSupport As Boolean

  Public ReadOnly Property ThermalProfilerSupport As Boolean
    Get
      Return mThermalProfilerSupport
    End Get
  End Property

  Private mTemplateVariables As List(Of String)
  Private mZenvetraRecipeForValidation As akx_recipe
  Private mAnalysisRecipeForValidation As AnalysisRecipe
  Private mOutputPath As String
  Private mMetadataTags As List(Of String)


  Public ReadOnly Property DataFileSelector As DataFileSelector
    Get
      Return mDataFileSelector
    End Get
  End Property

  Private mImageFilesToSave As ImageFileSelector

  ''' <summary>
  ''' Assigning a different instance sets PreviousLayout to 100, so the next Panel read rebuilds the
  ''' layout with the new control; assigning the same instance keeps the current layout.
  ''' </summary>
  Public Property ImageFilesToSave As ImageFileSelector
    Get
      Return mImageFilesToSave
    End Get
    Set(value As ImageFileSelector)
      If value IsNot mImageFilesToSave Then
        PreviousLayout = 100
      End If
      mImageFilesToSave = value
    End Set
  End Property

  Private chkGaugeResultsTable As CheckBox
  Private mGaugeResultsTableCheckboxVisible As Boolean

  ''' <summary>
  ''' A change marks the layout stale; the checkbox's visibility and the container height follow it
  ''' on the next Panel read.
  ''' </summary>
  Public Property GaugeResultsTableCheckboxVisible As Boolean
    Get
      Return mGaugeResultsTableCheckboxVisible
    End Get
    Set(value As Boolean)
      If value <> mGaugeResultsTableCheckboxVisible Then
        PreviousLayout = 100
        mGaugeResultsTableCheckboxVisible = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads and writes the checkbox directly; Validate counts it as one of the autosave options.
  ''' </summary>
  Public Property GaugeResultsTable As Boolean
    Get
      Return chkGaugeResultsTable.Checked
    End Get
    Set(value As Boolean)
      chkGaugeResultsTable.Checked = value
    End Set
  End Property

  Private mRtaSettings As RtaSettings

  ''' <summary>
  ''' As with ImageFilesToSave, a different instance forces a rebuild on the next Panel read. When
  ''' RTA settings are present, Validate also requires a Saved File Filter choice if data or image
  ''' files are to be saved.
  ''' </summary>
  Public Property RtaSettings As RtaSettings
    Get
      Return mRtaSettings
    End Get
    Set(value As RtaSettings)
      If value IsNot mRtaSettings Then
        PreviousLayout = 100
      End If
      mRtaSettings = value
    End Set
  End Property

  Private mMetadata As Velmerel.StudioControls.Metadata

  ''' <summary>
  ''' Validate writes the trimmed Test Id into this object, so it must be set whenever TestIdVisible
  ''' is True.
  ''' </summary>
  Public Property Metadata As Velmerel.StudioControls.Metadata
    Get
      Return mMetadata
    End Get
    Set(value As Velmerel.StudioControls.Metadata)
      mMetadata = value
      If value IsNot Nothing Then cmbTestId.Text = value.TestId
    End Set
  End Property

  ''' <summary>
  ''' Shows or hides the Test Id row at once. The rows below move only when Panel next lays the
  ''' controls out, since SetControlLocations applies the 38-pixel shift.
  ''' </summary>
  Public Property TestIdVisible As Boolean
    Get
      Return mTestIdVisible
    End Get
    Set(value As Boolean)
      If value <> mTestIdVisible Then
        mTestIdVisible = value
        lblTestId.Visible = mTestIdVisible
        cmbTestId.Visible = mTestIdVisible
      End If
    End Set
  End Property

  ''' <summary>
  ''' Splices the chosen tag into the filename template. An empty box takes the tag alone, a
  ''' selection is replaced, and otherwise the tag goes in at the caret. For example, "A_B" with the
  ''' caret at 2 and the tag "&lt;RoiName&gt;" becomes "A_&lt;RoiName&gt;B", and with "B" selected
  ''' it becomes "A_&lt;RoiName&gt;". The prior text is saved with SetUndoState first; a position
  ''' inside an existing tag brings up an error box instead.
  ''' </summary>
  Private Sub mFilenameMetadataSelector_TagSelected(sender As Object, TagName As String)
    If Not String.IsNullOrWhiteSpace(cmbFilenameTemplate.Text) Then
      Dim tmp As String
      If Me.cmbFilenameTemplate.SelectionLength > 0 Then
        If Me.cmbFilenameTemplate.Text.CanInsertTag(Me.cmbFilenameTemplate.SelectionStart,
                                                    Me.cmbFilenameTemplate.SelectionStart + Me.cmbFilenameTemplate.SelectionLength) Then
          tmp = cmbFilenameTemplate.Text
          cmbFilenameTemplate.SetUndoState(tmp)
          tmp = tmp.Remove(Me.cmbFilenameTemplate.SelectionStart, Me.cmbFilenameTemplate.SelectionLength)
          tmp = tmp.Insert(Me.cmbFilenameTemplate.SelectionStart, TagName)
          Me.cmbFilenameTemplate.Text = tmp
        Else
          MessageBox.Show("Can't insert a metadata tag inside an existing tag.", "Filename Template Insert Tag Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
      Else
        If Me.cmbFilenameTemplate.Text.CanInsertTag(Me.cmbFilenameTemplate.SelectionStart) Then
          tmp = cmbFilenameTemplate.Text
          cmbFilenameTemplate.SetUndoState(tmp)
          tmp = tmp.Insert(Me.cmbFilenameTemplate.SelectionStart, TagName)
          Me.cmbFilenameTemplate.Text = tmp
        Else
          MessageBox.Show("Can't insert a metadata tag inside an existing tag.", "Filename Template Insert Tag Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
      End If
    Else
      Me.cmbFilenameTemplate.Text = TagName
    End If
  End Sub

  ''' <summary>
  ''' Same splicing as for the filename template, applied to the output path box.
  ''' </summary>
  Private Sub mPathMetadataSelector_TagSelected(sender As Object, TagName As String)
    If Not String.IsNullOrWhiteSpace(cmbOutputPathTemplate.Text) Then
      Dim tmp As String
      If Me.cmbOutputPathTemplate.SelectionLength > 0 Then
        If Me.cmbOutputPathTemplate.Text.CanInsertTag(Me.cmbOutputPathTemplate.SelectionStart, _
                    Me.cmbOutputPathTemplate.SelectionStart + Me.cmbOutputPathTemplate.SelectionLength) Then
          tmp = cmbOutputPathTemplate.Text
          cmbOutputPathTemplate.SetUndoState(tmp)
          tmp = tmp.Remove(Me.cmbOutputPathTemplate.SelectionStart, Me.cmbOutputPathTemplate.SelectionLength)
          tmp = tmp.Insert(Me.cmbOutputPathTemplate.SelectionStart, TagName)
          Me.cmbOutputPathTemplate.Text = tmp
        Else
          MessageBox.Show("Can't insert a metadata tag inside an existing tag.", "Output Path Template Insert Tag Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
      Else
        If Me.cmbOutputPathTemplate.Text.CanInsertTag(Me.cmbOutputPathTemplate.SelectionStart) Then
          tmp = cmbOutputPathTemplate.Text
          cmbOutputPathTemplate.SetUndoState(tmp)
          tmp = tmp.Insert(Me.cmbOutputPathTemplate.SelectionStart, TagName)
          Me.cmbOutputPathTemplate.Text = tmp
        Else
          MessageBox.Show("Can't insert a metadata tag inside an existing tag.", "Output Path Template Insert Tag Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
      End If
    Else
      Me.cmbOutputPathTemplate.Text = TagName
    End If
  End Sub

  ''' <summary>
  ''' Returns mPanel arranged for Layout, rebuilding only when Layout differs from PreviousLayout.
  ''' Before a rebuild, the controls are removed from the container the other layout uses;
  ''' LayoutControls then adds them where this layout needs them. On the first call PreviousLayout
  ''' is -1, so there is nothing to remove.
  ''' </summary>
  Public ReadOnly Property Panel(ByVal Layout As LayoutValue) As Panel
    Get
      If PreviousLayout > -1 Then
        If PreviousLayout = Layout Then
          Return mPanel
        End If
        Select Case Layout
          Case LayoutValue.GroupboxOnPanel
            mPanel.Controls.Remove(mDataFileSelector.Control)
            mPanel.Controls.Remove(lblTestId)
            mPanel.Controls.Remove(cmbTestId)
            mPanel.Controls.Remove(btnMetadata)
            mPanel.Controls.Remove(lblFilenameTemplate)
            mPanel.Controls.Remove(cmbFilenameTemplate)
            mPanel.Controls.Remove(lblOutputPathTemplate)
            mPanel.Controls.Remove(cmbOutputPathTemplate)
            mPanel.Controls.Remove(btnBrowseForOutputPath)
            mPanel.Controls.Remove(lblEvalutedPathTemplate)
            mPanel.Controls.Remove(chkGaugeResultsTable)
            ' The empty first case skips the removal when the sub-control is Nothing.
            Select Case True
              Case mImageFilesToSave Is Nothing
              Case Else
                mPanel.Controls.Remove(mImageFilesToSave.Control)
            End Select
            Select Case True
              Case mRtaSettings Is Nothing
              Case Else
                mPanel.Controls.Remove(mRtaSettings.Control)
            End Select
          Case LayoutValue.PanelOnly
            grpOutputSettings.Controls.Remove(mDataFileSelector.Control)
            grpOutputSettings.Controls.Remove(lblTestId)
            grpOutputSettings.Controls.Remove(cmbTestId)
            grpOutputSettings.Controls.Remove(btnMetadata)
            grpOutputSettings.Controls.Remove(lblFilenameTemplate)
            grpOutputSettings.Controls.Remove(cmbFilenameTemplate)
            grpOutputSettings.Controls.Remove(lblOutputPathTemplate)
            grpOutputSettings.Controls.Remove(cmbOutputPathTemplate)
            grpOutputSettings.Controls.Remove(btnBrowseForOutputPath)
            grpOutputSettings.Controls.Remove(lblEvalutedPathTemplate)
            grpOutputSettings.Controls.Remove(chkGaugeResultsTable)
            ' In PanelOnly, the emptied group box itself also comes off the panel.
            mPanel.Controls.Remove(grpOutputSettings)
            Select Case True
              Case mImageFilesToSave Is Nothing
              Case Else
                mPanel.Controls.Remove(mImageFilesToSave.Control)
            End Select
            Select Case True
              Case mRtaSettings Is Nothing
              Case Else
                mPanel.Controls.Remove(mRtaSettings.Control)
            End Select
        End Select
      End If

      ' Recorded before the layout is built, so a repeated call with the same value returns the
      ' panel as it is.
      PreviousLayout = Layout
      LayoutControls(Layout)
      Return mPanel
    End Get
  End Property

  ''' <summary>
  ''' Stacks the rows from VerticalOffset downward. Each label starts 10 + VerticalGap pixels below
  ''' the previous label's bottom (24 with a gap of 14), and each combo sits to the label's right, 3
  ''' pixels higher. The Metadata button stays at y 50 whatever the offset. When the Test Id row is
  ''' hidden, every row below it moves up 38 pixels.
  ''' </summary>
  Private Sub SetControlLocations(ByVal VerticalOffset As Integer, ByVal VerticalGap As Integer)
    mDataFileSelector.Control.Location = New Point(76, VerticalOffset)
    btnMetadata.Location = New Point(mDataFileSelector.Control.Right + 12, 50)
    lblTestId.Location = New Point(82, mDataFileSelector.Control.Bottom + VerticalGap + 10)
    cmbTestId.Location = New Point(lblTestId.Right + 3, lblTestId.Top - 3)
    lblFilenameTemplate.Location = New Point(26, lblTestId.Bottom + VerticalGap + 10)
    cmbFilenameTemplate.Location = New Point(lblFilenameTemplate.Right + 3, lblFilenameTemplate.Top - 3)
    lblOutputPathTemplate.Location = New Point(11, lblFilenameTemplate.Bottom + VerticalGap + 10)
    cmbOutputPathTemplate.Location = New Point(cmbFilenameTemplate.Left, lblOutputPathTemplate.Top - 3)
    btnBrowseForOutputPath.Location = New Point(cmbOutputPathTemplate.Right + 6, cmbOutputPathTemplate.Top)
    ' With VerticalGap at 14, this label starts 5 pixels under the output path box.
    lblEvalutedPathTemplate.Location = New Point(cmbOutputPathTemplate.Left, cmbOutputPathTemplate.Bottom + VerticalGap - 9)
    chkGaugeResultsTable.Location = New Point(cmbOutputPathTemplate.Left, lblEvalutedPathTemplate.Bottom + VerticalGap)

    If mTestIdVisible = False Then
      ' remove space for "Test Id" controls
      Dim Gap As Integer = 38
      lblFilenameTemplate.Top -= Gap
      cmbFilenameTemplate.Top -= Gap
      lblOutputPathTemplate.Top -= Gap
      cmbOutputPathTemplate.Top -= Gap
      btnBrowseForOutputPath.Top -= Gap
      lblEvalutedPathTemplate.Top -= Gap
      chkGaugeResultsTable.Top -= Gap
    End If
  End Sub

  ''' <summary>
  ''' Adds the controls to the container of the chosen layout, positions them and sizes the
  ''' containers to fit. The optional image and RTA controls are centred below the main rows, and
  ''' each one moves the bottom edge down. Sizes are set after SetControlLocations because they are
  ''' measured from the positioned controls.
  ''' </summary>
  Private Sub LayoutControls(ByVal Layout As LayoutValue)
    Dim VerticalGap As Integer = 14

    Dim OffsetVertical As Integer
    Select Case Layout
      ' The rows start 28 pixels down inside the group box, and 12 pixels down when placed
      ' directly on the panel.
      Case LayoutValue.GroupboxOnPanel
        OffsetVertical = 28
      Case LayoutValue.PanelOnly
        OffsetVertical = 12
    End Select

    Select Case Layout
      Case LayoutValue.GroupboxOnPanel
        grpOutputSettings.Controls.Add(mDataFileSelector.Control)
        grpOutputSettings.Controls.Add(lblTestId)
        grpOutputSettings.Controls.Add(cmbTestId)
        grpOutputSettings.Controls.Add(btnMetadata)
        grpOutputSettings.Controls.Add(lblFilenameTemplate)
        grpOutputSettings.Controls.Add(cmbFilenameTemplate)
        grpOutputSettings.Controls.Add(lblOutputPathTemplate)
        grpOutputSettings.Controls.Add(cmbOutputPathTemplate)
        grpOutputSettings.Controls.Add(btnBrowseForOutputPath)
        grpOutputSettings.Controls.Add(lblEvalutedPathTemplate)
        grpOutputSettings.Controls.Add(chkGaugeResultsTable)
        chkGaugeResultsTable.Visible = mGaugeResultsTableCheckboxVisible

        mPanel.Controls.Add(grpOutputSettings)

        SetControlLocations(OffsetVertical, VerticalGap)

        ' The group box is sized from the browse button's right edge and the evaluated-path
        ' label's bottom, plus margins of 14 and 22; the blocks that follow only change the
        ' height.
        grpOutputSettings.Size = New Size(btnBrowseForOutputPath.Right + 14, lblEvalutedPathTemplate.Bottom + 22)
        mPanel.Width = grpOutputSettings.Width
        ' VB's / gives a Double, and assigning it to Left rounds a tie to the even integer. For
        ' example, a 401-wide box and a 150-wide checkbox give 200.5 - 75 = 125.5, stored as 126.
        chkGaugeResultsTable.Left = (grpOutputSettings.Width / 2) - (chkGaugeResultsTable.Width / 2)
        If mGaugeResultsTableCheckboxVisible Then
          grpOutputSettings.Height = chkGaugeResultsTable.Bottom + 22
        End If

        If mImageFilesToSave IsNot Nothing Then
          grpOutputSettings.Controls.Add(mImageFilesToSave.Control)
          Dim yLocation As Integer
          ' The image control goes 14 pixels under the checkbox when the checkbox is shown, and
          ' otherwise 36 pixels under the browse button.
          If mGaugeResultsTableCheckboxVisible Then
            yLocation = chkGaugeResultsTable.Bottom + 14
          Else
            yLocation = btnBrowseForOutputPath.Bottom + 36
          End If
          mImageFilesToSave.Control.Location = _
            New Point((grpOutputSettings.Width / 2) - (mImageFilesToSave.Control.Size.Width / 2), yLocation)
          grpOutputSettings.Height = mImageFilesToSave.Control.Bottom + 22
        End If

        If mRtaSettings IsNot Nothing Then
          grpOutputSettings.Controls.Add(mRtaSettings.Control)
          Dim yRtaSettingsControlTop As Integer

          ' The RTA block goes 36 pixels under the image control if there is one. Otherwise it
          ' goes 14 pixels under the checkbox, or under the evaluated-path label when the checkbox
          ' is hidden.
          If mImageFilesToSave IsNot Nothing Then
            yRtaSettingsControlTop = mImageFilesToSave.Control.Bottom + 36
          Else
            If mGaugeResultsTableCheckboxVisible Then
              yRtaSettingsControlTop = chkGaugeResultsTable.Bottom + 14
            Else
              yRtaSettingsControlTop = lblEvalutedPathTemplate.Bottom + 14
            End If
          End If
          mRtaSettings.Control.Location = _
            New Point((grpOutputSettings.Width / 2) - (mRtaSettings.Control.Size.Width / 2), yRtaSettingsControlTop)
          grpOutputSettings.Height = mRtaSettings.Control.Bottom + 20
        End If

        ' mPanel should enclose the group box with no margins.
        mPanel.Height = grpOutputSettings.Height

      Case LayoutValue.PanelOnly
        ' mPanel covers the child controls with margins.
        mPanel.Height = lblEvalutedPathTemplate.Bottom + OffsetVertical

        mPanel.Controls.Add(mDataFileSelector.Control)
        mPanel.Controls.Add(lblTestId)
        mPanel.Controls.Add(cmbTestId)
        mPanel.Controls.Add(btnMetadata)
        mPanel.Controls.Add(lblFilenameTemplate)
        mPanel.Controls.Add(cmbFilenameTemplate)
        mPanel.Controls.Add(lblOutputPathTemplate)
        mPanel.Controls.Add(cmbOutputPathTemplate)
        mPanel.Controls.Add(btnBrowseForOutputPath)
        mPanel.Controls.Add(lblEvalutedPathTemplate)
        mPanel.Controls.Add(chkGaugeResultsTable)
        chkGaugeResultsTable.Visible = mGaugeResultsTableCheckboxVisible
        SetControlLocations(OffsetVertical, VerticalGap)

        ' The panel is 16 pixels wider than the browse button's right edge; the centred checkbox
        ' and sub-controls use the same rounding as in the group box layout.
        mPanel.Width = btnBrowseForOutputPath.Right + 16
        chkGaugeResultsTable.Left = (mPanel.Width / 2) - (chkGaugeResultsTable.Width / 2)

        If mImageFilesToSave IsNot Nothing Then
          mPanel.Controls.Add(mImageFilesToSave.Control)
          Dim yLocation As Integer
          If mGaugeResultsTableCheckboxVisible Then
            yLocation = chkGaugeResultsTable.Bottom + 14
          Else
            yLocation = btnBrowseForOutputPath.Bottom + 34
          End If
          mImageFilesToSave.Control.Location = _
            New Point((mPanel.Width / 2) - (mImageFilesToSave.Control.Size.Width / 2), yLocation)
          ' Each optional block resets the panel height to its own bottom plus OffsetVertical, so
          ' the last block added sets the final height.
          mPanel.Height = mImageFilesToSave.Control.Bottom + OffsetVertical
        End If

        If mRtaSettings IsNot Nothing Then
          Dim yRtaSettingsControlTop As Integer

          If mImageFilesToSave IsNot Nothing Then
            yRtaSettingsControlTop = mImageFilesToSave.Control.Bottom + 36
          Else
            If mGaugeResultsTableCheckboxVisible Then
              yRtaSettingsControlTop = chkGaugeResultsTable.Bottom + 14
            Else
              yRtaSettingsControlTop = lblEvalutedPathTemplate.Bottom + 14
            End If
          End If

          mRtaSettings.Control.Location = _
            New Point((mPanel.Width / 2) - (mRtaSettings.Control.Size.Width / 2), yRtaSettingsControlTop)
          mPanel.Controls.Add(mRtaSettings.Control)
          mPanel.Height = mRtaSettings.Control.Bottom + OffsetVertical
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Opens a BetterFolderBrowser rooted as close as possible to the current output path template.
  ''' It writes back the chosen folder followed by the part of the template from the segment holding
  ''' the first tag onward.
  ''' </summary>
  Private Sub btnBrowseForOutputPath_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim dialog As New BetterFolderBrowser
    dialog.Title = "Select the destination folder for the profiling results"

    ' form root folder from the <Timestamp> name of the current name template
    Dim format As String = cmbOutputPathTemplate.Text

    ' keep the last folder name that holds the first tag
    Dim LastFolderName As String
    Dim Index1 As Integer = format.IndexOf("<")
    ' Example: "C:\Users\x\<Timestamp>" has its first "<" at index 11; scanning back finds "\" at
    ' 10, so LastFolderName is "<Timestamp>". When no "\" precedes the tag, Index2 stays -1 and
    ' the whole template is kept. With no tag, or a tag at index 2 or earlier, LastFolderName
    ' stays Nothing and the chosen folder is used alone.
    If Index1 > 2 Then
      Dim Index2 As Integer = -1
      For i As Integer = Index1 - 1 To 0 Step -1
        If format.Chars(i) = "\" Then
          Index2 = i
          Exit For
        End If
      Next
      LastFolderName = format.Substring(Index2 + 1)
    End If

    ' find parent folder
    Dim ValidatedFormat As String
    ' Stripping spaces, "*", "?", "<", ">" and "|" turns tags into plain names, e.g.
    ' "C:\Users\x\<Timestamp>" into "C:\Users\x\Timestamp", so the result can be checked as a path
    ' and its deepest existing folder found.
    ValidatedFormat = Regex.Replace(format, "[ *?<>|]", String.Empty)

    If ValidatedFormat.EndsWith("\") Then
      ValidatedFormat = ValidatedFormat.Remove(ValidatedFormat.Length - 1)
    End If
    Dim r As New Regex(RegExLibrary.WellFormedPath)
    ' When the stripped text isn't a well-formed path, or no part of it exists, the dialog starts
    ' at the Desktop.
    If r.IsMatch(ValidatedFormat) Then
      Dim p As String = VelmeRel.Utility.Directory.DeepestExistingSubfolder(ValidatedFormat)
      If Not String.IsNullOrWhiteSpace(p) Then
        dialog.RootFolder = p
      Else
        dialog.RootFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
      End If
    Else
      dialog.RootFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
    End If

    If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
      Dim s As String = dialog.SelectedPath
      ' Doubled separators are collapsed, so picking the drive root "D:\" with "<Timestamp>" gives
      ' "D:\<Timestamp>" rather than "D:\\<Timestamp>".
      If Not String.IsNullOrWhiteSpace(LastFolderName) Then
        s &= "\" & LastFolderName
        s = s.Replace("\\", "\")
      End If
      cmbOutputPathTemplate.Text = s
    End If
  End Sub

  ''' <summary>
  ''' Checks the settings in order and throws an Exception with a user-facing message at the first
  ''' failure; the overwrite check comes last and throws its own exception type. Besides checking,
  ''' it trims the Test Id and copies it into Metadata, and in thermal mode it changes the output
  ''' configs of the stored validation recipe.
  ''' </summary>
  Public Sub Validate()

    If mTestIdVisible Then
      If String.IsNullOrWhiteSpace(cmbTestId.Text) Then
        Throw New Exception("'Test Id' cannot be empty.")
      End If

      ' A single letter or digit anywhere is enough, e.g. "-1-".
      If Not Regex.IsMatch(cmbTestId.Text, "[a-zA-Z0-9]") Then
        Throw New Exception("'Test Id' must contain at least 1 alphanumeric character.")
      End If

      cmbTestId.Text = cmbTestId.Text.Trim()

      mMetadata.TestId = cmbTestId.Text
    End If

    Dim Nodes() As String = cmbFilenameTemplate.Text.Split("\"c)
    If Nodes.Length > 2 And Nodes(0) = String.Empty Then
      ' something like "\roiname"
    End If

    ' Only the last "\"-separated part, the file name proper, is tested for tags; earlier parts
    ' name subfolders. For example, "<RoiName>\<TestId>" fails outside DIC because its last part
    ' lacks <RoiName>.
    Nodes = cmbFilenameTemplate.Text.Split("\"c)
    If mMode <> ModeValue.DIC AndAlso Nodes(Nodes.Length - 1).ToLower.Contains("<roiname>") = False Then
      Throw New Exception("The Filename Template must include the <RoiName> tag.")
    End If

    ' In thermal mode, the file name part needs <ProfileSecondsAndTemp>, or <ProfileRuntime>
    ' together with one of the three temperature tags, all matched ignoring case. For example,
    ' "<TestId>_<RoiName>_<ProfileRuntime>_<TemperatureNominal>" passes and
    ' "<TestId>_<RoiName>_<ProfileRuntime>" fails.
    If mThermalProfilerSupport Then
      Dim last As String = Nodes(Nodes.Length - 1)
      Dim s As String

      s = "<profilesecondsandtemp>"
      Dim b1 As Boolean = True
      If b1 <> last.ToLower.Contains(s) Then
        s = "<profileruntime>"
        Dim b2 As Boolean = True
        If b2 = last.ToLower.Contains(s) Then
          s = "<temperaturereading>"
          Dim b3 As Boolean = True
          If (b3 <> last.ToLower.Contains(s)) AndAlso (b3 <> last.ToLower.Contains("<temperaturenominal>")) AndAlso (b3 <> last.ToLower.Contains("<temperaturesetpoint>")) Then
            Throw New Exception("The Filename Template must include the <TemperatureReading>, <TemperatureNominal> or <TemperatureSetpoint> tag when using the <ProfileRuntime> tag.")
          End If
        Else
          Throw New Exception("The Filename Template must include the <ProfileSecondsAndTemp> or <ProfileRuntime> tag.")
        End If
      End If
    End If

    ' ensure at least one autosave option is checked

    If (mDataFileSelector.DataFile Is Nothing And
      Not chkGaugeResultsTable.Checked And
      (ImageFilesToSave Is Nothing OrElse ImageFilesToSave.OutputsSelected = False) And
      (RtaSettings Is Nothing OrElse (RtaSettings.ReportSummary = False AndAlso
                                      RtaSettings.ReportContent = OutputConfigRecipeReport.ContentValue.None))) _
      Then
      ' Reached when no data file type is chosen, the gauge table is off, no image outputs are
      ' selected, and the RTA settings, if any, ask for neither a summary nor report content.
      Throw New Exception("At least one Autosave option must be active.")
    End If

    ' When RTA settings are present, saving data or image files also needs a Saved File Filter
    ' choice other than None.
    If RtaSettings IsNot Nothing Then
      If (mDataFileSelector.DataFile IsNot Nothing Or
       (ImageFilesToSave IsNot Nothing AndAlso ImageFilesToSave.OutputsSelected)) AndAlso
       RtaSettings.SaveFileSettings = RtaSettings.SaveFileSettingsValue.None Then

        Throw New Exception("At least one 'RTA Settings - Saved File Filter' checkbox must be active.")
      End If
    End If

    Dim timestampkey As String

    ' Builds the tag values for the output path: TestId only when the Test Id row is shown, the
    ' operator from UserConfiguration, and the current local time as yyyyMMddTHHmmss. The time
    ' goes under the key that matches the thermal state, which the unsupported-tags message also
    ' names.
    Dim pairs As New Dictionary(Of String, String)
    If mTestIdVisible Then
      pairs.Add("TestId", cmbTestId.Text)
    End If
    pairs.Add("OperatorId", UserConfiguration.Singleton.Metadata.OperatorId)
    If mThermalProfilerSupport Then
      timestampkey = "ProfileStartTimestamp"
    Else
      timestampkey = "Timestamp"
    End If
    pairs.Add(timestampkey, Now.ToString("yyyyMMddTHHmmss"))

    Dim fullpath As String = String.Empty
    ' Each of the two template exceptions is turned into a message naming the template; any other
    ' exception passes through unchanged.
    Try
      If mThermalProfilerSupport Then
        fullpath = mZenvetraRecipeForValidation.OnDemand.FillAndCheckPathTemplate(cmbOutputPathTemplate.Text, pairs)
      Else
        fullpath = mAnalysisRecipeForValidation.FillAndCheckPathTemplate(cmbOutputPathTemplate.Text, pairs)
      End If
    Catch ex As TemplateUnknownVariablesException
      Throw New Exception("Invalid Output Path (unsupported tags):" & vbLf & vbLf & ex.Template & vbLf & vbLf & "Only <TestId>, <OperatorId> and <" & timestampkey & "> are supported.")
    Catch ex As TemplateInvalidFilenameException
      Throw New Exception("Output Path" & vbLf & vbLf & ex.Template & vbLf & vbLf & "contains invalid filename characters.")
    End Try

    ' Trailing separators are removed here and leading ones from the filename template below, so
    ' joining them with one "\" gives a single separator. For example, "C:\out\" and "\<RoiName>"
    ' make "C:\out\<RoiName>".
    While fullpath.EndsWith("\")
      fullpath = fullpath.Remove(fullpath.Count - 1)
    End While

    Dim format As String = cmbFilenameTemplate.Text
    While format.StartsWith("\")
      format = format.Remove(0, 1)
    End While

    Dim outputlist As List(Of AnalysisRecipeBase.OutputFilename)
    If mThermalProfilerSupport Then
      ' The config change stays on mZenvetraRecipeForValidation until that property is set again.
      For Each recipe As AnalysisRecipe In mZenvetraRecipeForValidation.ProfileAcq
        ' Each ProfileAcq is left with exactly one output config, an OutputConfigZenvetraDisp,
        ' before names are generated.
        recipe.LocalOutputConfig.Clear()
        recipe.LocalOutputConfig.Add(New OutputConfigAkxDisp)
      Next
      ' Filename generation receives the expanded profile tag, not the short form.
      format = Regex.Replace(format, "<ProfileSecondsAndTemp>", _
                             "<ProfileRuntime:D5>s(<TemperatureReading:F0>C)", RegexOptions.IgnoreCase)
      Try
        outputlist = mZenvetraRecipeForValidation.GenerateProfileOutputFilenames(fullpath & "\" & format)
      Catch ex As TemplateUnknownVariablesException
        Throw New Exception("Invalid Output Filename (unsupported tags):" & vbLf & vbLf & ex.Template)
      End Try
    Else
      Dim dummy As New AnalysisRecipe(mAnalysisRecipeForValidation, AnalysisRecipeBase.CopyFilter.Everything)
      mAnalysisRecipeForValidation.LocalOutputConfig.Clear()
      mAnalysisRecipeForValidation.LocalOutputConfig.Add(New OutputConfigAkxDisp)
      outputlist = dummy.GenerateOutputFilenames(fullpath & "\" & format)
    End If

    ' Each generated name carries Valid and Duplicate flags. All invalid names are listed, one per
    ' line, before the duplicate check runs.
    If outputlist.Any(Function(x) x.Valid = False) Then
      ' output template contains invalid filename chars
      Dim invalidfilenames As String = String.Empty
      Dim stmp As String

      Dim list = outputlist.Where(Function(x) x.Valid = False).Select(Function(y) y.Filename).ToList
      For Each filename In list
        stmp = filename
        invalidfilenames &= vbLf & stmp
      Next
      invalidfilenames = "The following filenames are invalid:" & vbLf & vbLf & invalidfilenames
      Throw New Exception(invalidfilenames)
    End If

    ' Duplicates are reported the same way, once the invalid-name check has passed.
    If outputlist.Any(Function(x) x.Duplicate = True) Then
      ' generated filenames won't be unique
      Dim duplicatefilenames As String = String.Empty
      Dim stmp As String

      Dim list = outputlist.Where(Function(x) x.Duplicate = True).Select(Function(y) y.Filename).ToList
      For Each filename In list
        stmp = filename
        duplicatefilenames &= vbLf & stmp
      Next
      duplicatefilenames = "The following filenames would be duplicates:" & vbLf & vbLf & duplicatefilenames
      Throw New Exception(duplicatefilenames)
    End If

    ' Runs only when the filled output folder already exists and a data file type is chosen. It
    ' searches recursively for "*." plus that type's name, under the deepest existing folder of
    ' the path; any match raises PossibleToOverwriteExistingOutputFileException.
    If System.IO.Directory.Exists(fullpath) Then
      If mDataFileSelector.DataFile IsNot Nothing Then
        Dim searchtxt As String = "*." & mDataFileSelector.DataFile.ToString
        Dim toplevel As String = VelmeRel.Utility.Directory.DeepestExistingSubfolder(fullpath)
        If System.IO.Directory.EnumerateFiles(toplevel, searchtxt, SearchOption.AllDirectories).Any Then
          Throw New PossibleToOverwriteExistingOutputFileException("The Output Path and/or Filename templates may cause existing files to be overwritten.")
        End If
      End If
    End If
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only the first call with disposing True unhooks every handler the constructor attached and
    ' disposes the DataFileSelector; disposedValue is set on every call.
    If Not Me.disposedValue Then
      If disposing Then
        RemoveHandler btnMetadata.Click, AddressOf btnMetadata_Click
        RemoveHandler cmbTestId.DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
        RemoveHandler cmbFilenameTemplate.SelectionChangeCommitted, AddressOf cmbFilenameTemplate_SelectionChangeCommitted
        RemoveHandler cmbFilenameTemplate.DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
        RemoveHandler cmbFilenameTemplate.ContextMenuStrip.Opening, AddressOf cmbFilenameTemplate_ContextMenuStrip_Opening
        RemoveHandler mFilenameMetadataSelector.TagSelected, AddressOf mFilenameMetadataSelector_TagSelected
        RemoveHandler cmbOutputPathTemplate.SelectionChangeCommitted, AddressOf cmbOutputPathTemplate_SelectionChangeCommitted
        RemoveHandler cmbOutputPathTemplate.DropDown, AddressOf VelmeRel.Utility.Misc.AdjustComboboxDropDownWidth
        RemoveHandler cmbOutputPathTemplate.ContextMenuStrip.Opening, AddressOf cmbOutputPathTemplate_ContextMenuStrip_Opening
        RemoveHandler mPathMetadataSelector.TagSelected, AddressOf mPathMetadataSelector_TagSelected
        RemoveHandler btnBrowseForOutputPath.Click, AddressOf btnBrowseForOutputPath_Click
        RemoveHandler mPanel.EnabledChanged, AddressOf mPanel_EnabledChanged
        mDataFileSelector.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region

End Class
