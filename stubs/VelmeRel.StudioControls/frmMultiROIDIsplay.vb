' Stands in for the maker's Velmerel.StudioControls library: the measurement result window (image
' with the regions, height display of the selected region, gauge table) and its Save All dialog
' with the data-file and image-file selectors the program's autosave settings reuse.
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Recipe

Namespace Velmerel.StudioControls

    ''' <summary>
    ''' Shows one measurement: Recipe is the analysed recipe whose regions carry their data and
    ''' calculated gauges. The table lists every gauge of every region (with its pass/warning/fail
    ''' grade when IncludeGaugePWFresult); selecting a row selects its region in the viewer and shows
    ''' the region's heights. The row menu opens a region's data in the surface-analysis program
    ''' (through the Open* events) and saves the results (Save All).
    ''' </summary>
    Public Class frmMultiROIDIsplay
        Inherits Form

        Public Event OpenPhaseInSurfaceAnalysis(ByVal sender As Object, ByVal AkxPhase As akx_phase, ByVal Name As String)
        Public Event OpenDisplacementInSurfaceAnalysis(ByVal sender As Object, ByVal AkxDisp As akx_disp, ByVal Name As String)

        Private ReadOnly mViewer As New ROIViewer With {.Dock = DockStyle.Fill, .BackColor = Color.Gray, .Centered = True, .AutoZoom = Atalasoft.Imaging.WinControls.AutoZoomMode.BestFit, .AutoDispose = True}
        Private ReadOnly mDisplacement As New frmDisplacementDisplay With {.Dock = DockStyle.Fill}
        Private WithEvents dgvGauges As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private ReadOnly mProgressBar As New AdvancedProgressBar With {.Visible = False, .ValueDisplayFormat = AdvancedProgressBar.ValueDisplayFormatValue.None}
        Private ReadOnly lblStatus As New ToolStripStatusLabel
        Private WithEvents mViewerEvents As ROIViewer
        Private mRecipe As AnalysisRecipe
        Private mRecipeGaugeName As String = String.Empty
        Private mIncludeGaugePWFresult As Boolean
        Private mFilesToSave As Integer

        Public Sub New()
            Size = New Size(1100, 600)
            Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 600}
            Dim images As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
            images.Panel1.Controls.Add(mViewer)
            images.Panel2.Controls.Add(mDisplacement)
            split.Panel1.Controls.Add(images)
            split.Panel2.Controls.Add(dgvGauges)
            Dim status As New StatusStrip
            status.Items.Add(lblStatus)
            Controls.Add(mProgressBar)
            Controls.Add(split)
            Controls.Add(status)
            mProgressBar.BringToFront()
            mViewerEvents = mViewer
            For Each c In {"Region", "Gauge", "Value", "Unit", "Result"}
                dgvGauges.Columns.Add(c, c)
            Next
            Dim menu As New ContextMenuStrip
            menu.Items.Add("Open Phase In Surface Analysis", Nothing, Sub() OpenSelected(False))
            menu.Items.Add("Open Displacement In Surface Analysis", Nothing, Sub() OpenSelected(True))
            menu.Items.Add(New ToolStripSeparator)
            menu.Items.Add("Save All...", Nothing, Sub() SaveAll())
            dgvGauges.ContextMenuStrip = menu
            AkxDispSaveOptions = New AKMSaveOptions
        End Sub

        Public ReadOnly Property ROIViewer As ROIViewer
            Get
                Return mViewer
            End Get
        End Property

        Public ReadOnly Property ProgressBar As AdvancedProgressBar
            Get
                Return mProgressBar
            End Get
        End Property

        Public ReadOnly Property DisplacementDisplay As frmDisplacementDisplay
            Get
                Return mDisplacement
            End Get
        End Property

        ''' <summary>All regions' heights are drawn on one colour scale rather than each on its own.</summary>
        Public Property CommonZScaleEnabled As Boolean
            Get
                Return mCommonZScale
            End Get
            Set(value As Boolean)
                mCommonZScale = value
                ShowRegion(SelectedRegion)
            End Set
        End Property
        Private mCommonZScale As Boolean

        Public Property AkxDispSaveOptions As AKMSaveOptions

        Public Property IncludeGaugePWFresult As Boolean
            Get
                Return mIncludeGaugePWFresult
            End Get
            Set(value As Boolean)
                mIncludeGaugePWFresult = value
                dgvGauges.Columns("Result").Visible = value
            End Set
        End Property

        ''' <summary>The gauge whose values label the regions in the viewer; empty takes each region's first gauge.</summary>
        Public Property RecipeGaugeName As String
            Get
                Return mRecipeGaugeName
            End Get
            Set(value As String)
                mRecipeGaugeName = If(value, String.Empty)
                UpdateViewerGauge()
            End Set
        End Property

        ''' <summary>Result files still being written for this window; the status bar shows the count.</summary>
        Public Property FilesToSave As Integer
            Get
                Return mFilesToSave
            End Get
            Set(value As Integer)
                mFilesToSave = Math.Max(0, value)
                lblStatus.Text = If(mFilesToSave > 0, "Saving " & mFilesToSave & " file(s)...", "All results saved.")
            End Set
        End Property

        Public Property Recipe As AnalysisRecipe
            Get
                Return mRecipe
            End Get
            Set(value As AnalysisRecipe)
                mRecipe = value
                LoadRecipe()
            End Set
        End Property

        Private Function Regions() As List(Of ROI)
            If mRecipe Is Nothing Then Return New List(Of ROI)
            Return mRecipe.Descendants.OfType(Of ROI)().ToList()
        End Function

        Private Sub LoadRecipe()
            dgvGauges.Rows.Clear()
            mViewer.SetRecipe(mRecipe, False)
            If mRecipe Is Nothing Then Return
            mViewer.Image = ResultImage.FullField(mRecipe)
            For Each roi In Regions()
                For Each g In roi.CalculatedGauges
                    Dim unit = If(g.Value Is Nothing OrElse g.Value.unit Is Nothing, String.Empty, g.Value.unit.ToString())
                    Dim row = dgvGauges.Rows.Add(roi.FullNameWithinRecipe, g.GaugeDef.Name, g.FormattedValue, unit, g.Result.ToString())
                    dgvGauges.Rows(row).Tag = roi
                    If mIncludeGaugePWFresult Then
                        dgvGauges.Rows(row).DefaultCellStyle.BackColor = ResultColour(g.Result)
                        dgvGauges.Rows(row).DefaultCellStyle.SelectionBackColor = ControlPaint.Dark(ResultColour(g.Result), 0.2F)
                    End If
                Next
            Next
            UpdateViewerGauge()
            ShowRegion(Regions().FirstOrDefault())
        End Sub

        Private Shared Function ResultColour(ByVal Result As AnalysisGaugeResult.GaugeResult) As Color
            Select Case Result
                Case AnalysisGaugeResult.GaugeResult.Fail : Return Color.LightCoral
                Case AnalysisGaugeResult.GaugeResult.Warning : Return Color.LightYellow
                Case AnalysisGaugeResult.GaugeResult.Pass, AnalysisGaugeResult.GaugeResult.Minimize : Return Color.LightGreen
                Case Else : Return SystemColors.Window
            End Select
        End Function

        Private Sub UpdateViewerGauge()
            Dim name = mRecipeGaugeName
            If name.Length = 0 Then
                Dim first = Regions().SelectMany(Function(r) r.CalculatedGauges).FirstOrDefault()
                If first IsNot Nothing Then name = first.GaugeDef.Name
            End If
            mViewer.Gauge = name
        End Sub

        Private ReadOnly Property SelectedRegion As ROI
            Get
                If dgvGauges.CurrentRow IsNot Nothing Then Return TryCast(dgvGauges.CurrentRow.Tag, ROI)
                Return Regions().FirstOrDefault(Function(r) r.FullNameWithinRecipe = mViewer.SelectedROI)
            End Get
        End Property

        Private Sub ShowRegion(ByVal Roi As ROI)
            If Roi Is Nothing Then
                mDisplacement.SetHeights(Nothing, String.Empty, Nothing)
                Return
            End If
            mViewer.SelectedROI = Roi.FullNameWithinRecipe
            Dim scale = If(mCommonZScale, frmDisplacementDisplay.Range(Regions().Select(Function(r) ResultImage.Heights(r.Data))), Nothing)
            mDisplacement.SetHeights(ResultImage.Heights(Roi.Data), Roi.FullNameWithinRecipe, scale)
        End Sub

        Private Sub dgvGauges_CurrentCellChanged(sender As Object, e As EventArgs) Handles dgvGauges.CurrentCellChanged
            If dgvGauges.CurrentRow IsNot Nothing Then ShowRegion(TryCast(dgvGauges.CurrentRow.Tag, ROI))
        End Sub

        Private Sub mViewerEvents_SelectedROIChanged(sender As Object, Roi As ROI) Handles mViewerEvents.SelectedROIChanged
            For Each row As DataGridViewRow In dgvGauges.Rows
                If row.Tag Is Roi Then
                    dgvGauges.CurrentCell = row.Cells(0)
                    Return
                End If
            Next
            ShowRegion(Roi)
        End Sub

        ''' <summary>Raises the Open event for the selected region's data (displacement made from its phase data).</summary>
        Private Sub OpenSelected(ByVal Displacement As Boolean)
            Dim roi = SelectedRegion
            Dim data = If(roi Is Nothing, Nothing, TryCast(roi.Data, akx_phase))
            If data Is Nothing Then
                MessageBox.Show("The selected region holds no data.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf Displacement Then
                RaiseEvent OpenDisplacementInSurfaceAnalysis(Me, If(TryCast(data, akx_disp), New akx_disp(data)), roi.Name)
            Else
                RaiseEvent OpenPhaseInSurfaceAnalysis(Me, data, roi.Name)
            End If
        End Sub

        ''' <summary>Saves every region's data file and chosen images into a folder the user picks.</summary>
        Private Sub SaveAll()
            Using dlg As New SaveAllDialog
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim saved = 0
                For Each roi In Regions().Where(Function(r) TypeOf r.Data Is akx_phase)
                    Dim data = DirectCast(roi.Data, akx_phase)
                    Dim baseName = IO.Path.Combine(dlg.Folder, String.Join("_", roi.FullNameWithinRecipe.Split(IO.Path.GetInvalidFileNameChars())))
                    If dlg.DataFileChoice.DataFile.HasValue Then
                        Select Case dlg.DataFileChoice.DataFile.Value
                            Case SaveAllDialog.DataFileSelector.DataFileValue.Phase
                                data.save(baseName & ".akx_phase", New AKMSaveOptions) : saved += 1
                            Case SaveAllDialog.DataFileSelector.DataFileValue.Disp
                                Dim disp = If(TryCast(data, akx_disp), New akx_disp(data))
                                disp.save(baseName & ".akx_disp", AkxDispSaveOptions) : saved += 1
                        End Select
                    End If
                    If dlg.ImageChoice.SurfaceImage Then
                        Using bmp = ResultImage.Surface(roi.Data)
                            If bmp IsNot Nothing Then bmp.Save(baseName & "_Surface.png", Imaging.ImageFormat.Png) : saved += 1
                        End Using
                    End If
                    If dlg.ImageChoice.DisplacementImage Then
                        Using bmp = frmDisplacementDisplay.Render(ResultImage.Heights(roi.Data), New Size(640, 480))
                            If bmp IsNot Nothing Then bmp.Save(baseName & "_Displacement.png", Imaging.ImageFormat.Png) : saved += 1
                        End Using
                    End If
                Next
                lblStatus.Text = saved & " file(s) saved to " & dlg.Folder
            End Using
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            mProgressBar.BringToFront()
        End Sub

        ''' <summary>
        ''' Choice of folder, data file and images for Save All. Its selectors are also used on their
        ''' own by the autosave settings.
        ''' </summary>
        Public Class SaveAllDialog
            Inherits OkCancelDialog

            Private ReadOnly txtFolder As New TextBox With {.Location = New Point(12, 12), .Width = 330}
            Friend ReadOnly DataFileChoice As New DataFileSelector
            Friend ReadOnly ImageChoice As New ImageFileSelector

            Public Sub New()
                Text = "Save All"
                txtFolder.Text = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Velmerel", "Results")
                Dim browse As New Button With {.Text = "...", .Location = New Point(348, 10), .Size = New Size(34, 23)}
                AddHandler browse.Click, Sub()
                                             Using fb As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
                                                 If fb.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = fb.SelectedPath
                                             End Using
                                         End Sub
                DataFileChoice.Control.Location = New Point(12, 44)
                ImageChoice.Control.Location = New Point(12, DataFileChoice.Control.Bottom + 8)
                Controls.AddRange(New Control() {txtFolder, browse, DataFileChoice.Control, ImageChoice.Control})
                ClientSize = New Size(Math.Max(394, ImageChoice.Control.Right + 12), ImageChoice.Control.Bottom + 52)
            End Sub

            Public ReadOnly Property Folder As String
                Get
                    Return txtFolder.Text
                End Get
            End Property

            Protected Overrides Sub OK_Button_Click(sender As Object, e As EventArgs)
                Try
                    IO.Directory.CreateDirectory(txtFolder.Text)
                Catch ex As Exception
                    MessageBox.Show("The folder cannot be created: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
                MyBase.OK_Button_Click(sender, e)
            End Sub

            ''' <summary>
            ''' Group box choosing the data file type, or none. The types offered depend on Mode
            ''' (Standard: phase and displacement; DFP: displacement; DIC: HDF); a value set by code
            ''' is kept and offered even if its mode does not offer it.
            ''' </summary>
            Public Class DataFileSelector
                Implements IDisposable

                Public Enum DataFileValue
                    Phase = 0
                    Disp = 1
                    HDF = 2
                    ActiveData = Phase
                    DeltaData = Disp
                End Enum

                Public Enum ModeValue
                    Standard = 0
                    DFP = 1
                    DIC = 2
                End Enum

                Private ReadOnly mGroup As New GroupBox With {.Text = "Data File", .Size = New Size(200, 50)}
                Private ReadOnly cmbDataFile As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(10, 18), .Width = 180}
                Private mMode As ModeValue = ModeValue.Standard

                Private Class Choice
                    Public Value As DataFileValue?
                    Public Caption As String
                    Public Overrides Function ToString() As String
                        Return Caption
                    End Function
                End Class

                Public Sub New()
                    mGroup.Controls.Add(cmbDataFile)
                    FillChoices(Nothing)
                End Sub

                Private Sub FillChoices(ByVal Selected As DataFileValue?)
                    cmbDataFile.Items.Clear()
                    cmbDataFile.Items.Add(New Choice With {.Caption = "None"})
                    Dim offered As New List(Of DataFileValue)
                    If mMode = ModeValue.Standard Then offered.Add(DataFileValue.Phase)
                    If mMode <> ModeValue.DIC Then offered.Add(DataFileValue.Disp)
                    If mMode = ModeValue.DIC Then offered.Add(DataFileValue.HDF)
                    If Selected.HasValue AndAlso Not offered.Contains(Selected.Value) Then offered.Add(Selected.Value)
                    For Each v In offered
                        cmbDataFile.Items.Add(New Choice With {.Value = v, .Caption = CaptionOf(v)})
                    Next
                    cmbDataFile.SelectedItem = cmbDataFile.Items.Cast(Of Choice).First(Function(c) Nullable.Equals(c.Value, Selected))
                End Sub

                Private Shared Function CaptionOf(ByVal Value As DataFileValue) As String
                    Select Case Value
                        Case DataFileValue.Phase : Return "Phase (.akx_phase)"
                        Case DataFileValue.Disp : Return "Displacement (.akx_disp)"
                        Case Else : Return "HDF (.hdf)"
                    End Select
                End Function

                Public ReadOnly Property Control As GroupBox
                    Get
                        Return mGroup
                    End Get
                End Property

                Public Property Mode As ModeValue
                    Get
                        Return mMode
                    End Get
                    Set(value As ModeValue)
                        mMode = value
                        FillChoices(DataFile)
                    End Set
                End Property

                ''' <summary>The chosen type, or Nothing for no data file.</summary>
                Public Property DataFile As DataFileValue?
                    Get
                        Return DirectCast(cmbDataFile.SelectedItem, Choice).Value
                    End Get
                    Set(value As DataFileValue?)
                        FillChoices(value)
                    End Set
                End Property

                Public Sub Dispose() Implements IDisposable.Dispose
                    mGroup.Dispose()
                End Sub
            End Class

            ''' <summary>
            ''' Group box of check boxes choosing the images and layouts to save. A copy made with
            ''' New(Other) takes the other's choices. PhaseSupported False clears and disables the
            ''' phase outputs; Enabled False disables the whole box.
            ''' </summary>
            Public Class ImageFileSelector
                Private ReadOnly mGroup As New GroupBox With {.Text = "Images"}
                Private ReadOnly mBoxes As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)
                Private Shared ReadOnly Names As String() = {"SurfaceImage", "ColorContourImage", "_3dGraphImage", "DisplacementImage", "PhaseImage",
                    "DiagonalsImage", "HorizontalCenterlineImage", "VerticalCenterlineImage", "LeftRightEdgesImage", "TopBottomEdgesImage",
                    "RoiLayout", "PhaseLayout", "DispLayout"}
                Private mPhaseSupported As Boolean = True

                Public Sub New()
                    For i = 0 To Names.Length - 1
                        Dim caption = System.Text.RegularExpressions.Regex.Replace(Names(i).TrimStart("_"c).Replace("3d", "3D "), "(?<=[a-z])(?=[A-Z])", " ")
                        Dim chk As New CheckBox With {.Text = caption, .AutoSize = True, .Location = New Point(12 + (i Mod 2) * 190, 20 + (i \ 2) * 24)}
                        mBoxes(Names(i)) = chk
                        mGroup.Controls.Add(chk)
                    Next
                    mGroup.Size = New Size(392, 20 + ((Names.Length + 1) \ 2) * 24 + 8)
                End Sub

                Public Sub New(ByVal Other As ImageFileSelector)
                    Me.New()
                    For Each n In Names
                        mBoxes(n).Checked = Other.mBoxes(n).Checked
                    Next
                    PhaseSupported = Other.PhaseSupported
                    Enabled = Other.Enabled
                End Sub

                Public ReadOnly Property Control As GroupBox
                    Get
                        Return mGroup
                    End Get
                End Property

                Public Property Enabled As Boolean
                    Get
                        Return mGroup.Enabled
                    End Get
                    Set(value As Boolean)
                        mGroup.Enabled = value
                    End Set
                End Property

                Public Property PhaseSupported As Boolean
                    Get
                        Return mPhaseSupported
                    End Get
                    Set(value As Boolean)
                        mPhaseSupported = value
                        For Each n In {"PhaseImage", "PhaseLayout"}
                            If Not value Then mBoxes(n).Checked = False
                            mBoxes(n).Enabled = value
                        Next
                    End Set
                End Property

                ''' <summary>Whether any image or layout is chosen.</summary>
                Public ReadOnly Property OutputsSelected As Boolean
                    Get
                        Return mBoxes.Values.Any(Function(c) c.Checked)
                    End Get
                End Property

                Private Property Box(ByVal Name As String) As Boolean
                    Get
                        Return mBoxes(Name).Checked
                    End Get
                    Set(value As Boolean)
                        ' Phase outputs stay off while phase is not supported.
                        mBoxes(Name).Checked = value AndAlso (mPhaseSupported OrElse Not Name.StartsWith("Phase"))
                    End Set
                End Property

                Public Property SurfaceImage As Boolean
                    Get
                        Return Box("SurfaceImage")
                    End Get
                    Set(value As Boolean)
                        Box("SurfaceImage") = value
                    End Set
                End Property

                Public Property ColorContourImage As Boolean
                    Get
                        Return Box("ColorContourImage")
                    End Get
                    Set(value As Boolean)
                        Box("ColorContourImage") = value
                    End Set
                End Property

                Public Property _3dGraphImage As Boolean
                    Get
                        Return Box("_3dGraphImage")
                    End Get
                    Set(value As Boolean)
                        Box("_3dGraphImage") = value
                    End Set
                End Property

                Public Property DisplacementImage As Boolean
                    Get
                        Return Box("DisplacementImage")
                    End Get
                    Set(value As Boolean)
                        Box("DisplacementImage") = value
                    End Set
                End Property

                Public Property PhaseImage As Boolean
                    Get
                        Return Box("PhaseImage")
                    End Get
                    Set(value As Boolean)
                        Box("PhaseImage") = value
                    End Set
                End Property

                Public Property DiagonalsImage As Boolean
                    Get
                        Return Box("DiagonalsImage")
                    End Get
                    Set(value As Boolean)
                        Box("DiagonalsImage") = value
                    End Set
                End Property

                Public Property HorizontalCenterlineImage As Boolean
                    Get
                        Return Box("HorizontalCenterlineImage")
                    End Get
                    Set(value As Boolean)
                        Box("HorizontalCenterlineImage") = value
                    End Set
                End Property

                Public Property VerticalCenterlineImage As Boolean
                    Get
                        Return Box("VerticalCenterlineImage")
                    End Get
                    Set(value As Boolean)
                        Box("VerticalCenterlineImage") = value
                    End Set
                End Property

                Public Property LeftRightEdgesImage As Boolean
                    Get
                        Return Box("LeftRightEdgesImage")
                    End Get
                    Set(value As Boolean)
                        Box("LeftRightEdgesImage") = value
                    End Set
                End Property

                Public Property TopBottomEdgesImage As Boolean
                    Get
                        Return Box("TopBottomEdgesImage")
                    End Get
                    Set(value As Boolean)
                        Box("TopBottomEdgesImage") = value
                    End Set
                End Property

                Public Property RoiLayout As Boolean
                    Get
                        Return Box("RoiLayout")
                    End Get
                    Set(value As Boolean)
                        Box("RoiLayout") = value
                    End Set
                End Property

                Public Property PhaseLayout As Boolean
                    Get
                        Return Box("PhaseLayout")
                    End Get
                    Set(value As Boolean)
                        Box("PhaseLayout") = value
                    End Set
                End Property

                Public Property DispLayout As Boolean
                    Get
                        Return Box("DispLayout")
                    End Get
                    Set(value As Boolean)
                        Box("DispLayout") = value
                    End Set
                End Property
            End Class
        End Class
    End Class

End Namespace
