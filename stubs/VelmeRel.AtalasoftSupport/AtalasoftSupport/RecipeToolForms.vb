' Part of the VelmeRel.AtalasoftSupport.RecipeTool stand-in: the recipe editor dialog, the RTA (run-time
' analysis) settings with their panel, and the gauge result summary window.
Imports System.IO
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports Shape = VelmeRel.Utility.Shape

Namespace VelmeRel.AtalasoftSupport

    Partial Public Class RecipeTool

        ''' <summary>The recipe editor the tool opens; handlers of RecipeEditorDialogOpening get it before it shows.</summary>
        Public Class EditRecipeDialogBase
            Inherits Form
            Public Property Recipe As akx_recipe
        End Class

        ''' <summary>Edits the recipe's name and its regions (name, shape and pixel rectangle) in a table.</summary>
        Friend Class EditRecipeDialog
            Inherits EditRecipeDialogBase

            Private ReadOnly mImageSize As Size
            Private ReadOnly txtName As New TextBox With {.Dock = DockStyle.Top}
            Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True,
                                                   .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            Public Property AcquireRequested As Boolean

            Public Sub New(Recipe As akx_recipe, ImageSize As Size)
                Me.Recipe = Recipe
                mImageSize = ImageSize
                Text = "Edit Recipe"
                ClientSize = New Size(560, 320)
                StartPosition = FormStartPosition.CenterParent
                grid.Columns.Add("RegionName", "Name")
                Dim shapes As New DataGridViewComboBoxColumn With {.Name = "Shape", .HeaderText = "Shape"}
                shapes.Items.AddRange([Enum].GetNames(GetType(Shape)))
                grid.Columns.Add(shapes)
                For Each c In {"X", "Y", "Width", "Height"}
                    grid.Columns.Add(c, c & " (px)")
                Next
                txtName.Text = Recipe.Name
                For Each roi In Recipe.OnDemand.Descendants.OfType(Of ROI)().Where(Function(r) r.NormalizedRectangle IsNot Nothing)
                    Dim r = Rectangle.Round(roi.NormalizedRectangle.AbsoluteRectangleF(New SizeF(ImageSize.Width, ImageSize.Height)))
                    Dim i = grid.Rows.Add(roi.Name, roi.NormalizedRectangle.Shape.ToString(), r.X, r.Y, r.Width, r.Height)
                    grid.Rows(i).Tag = roi
                Next
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim ok As New Button With {.Text = "OK"}
                Dim acquire As New Button With {.Text = "Acquire"}
                AddHandler ok.Click, Sub() Accept(False)
                AddHandler acquire.Click, Sub() Accept(True)
                buttons.Controls.AddRange({cancel, ok, acquire})
                Controls.Add(grid)
                Controls.Add(New Label With {.Text = "Recipe name", .Dock = DockStyle.Top, .Height = 18})
                Controls.Add(txtName)
                Controls.Add(buttons)
                txtName.BringToFront()
                grid.BringToFront()
                CancelButton = cancel
            End Sub

            Private Iterator Function EditedRows() As IEnumerable(Of DataGridViewRow)
                For Each row As DataGridViewRow In grid.Rows
                    If Not row.IsNewRow Then Yield row
                Next
            End Function

            Private Sub Accept(Acquire As Boolean)
                grid.EndEdit()
                Dim names As New HashSet(Of String)
                For Each row In EditedRows()
                    Dim name = Convert.ToString(row.Cells(0).Value).Trim()
                    Dim values = Enumerable.Range(2, 4).Select(Function(i) Convert.ToString(row.Cells(i).Value)).ToList()
                    Dim n As Integer
                    If name = "" OrElse Not names.Add(name) Then
                        MessageBox.Show("Each region needs a name of its own.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                    If values.Any(Function(v) Not Integer.TryParse(v, n)) OrElse CInt(values(2)) <= 0 OrElse CInt(values(3)) <= 0 Then
                        MessageBox.Show("Region '" & name & "' needs whole numbers, a positive width and a positive height.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                Next
                AcquireRequested = Acquire
                DialogResult = DialogResult.OK
            End Sub

            ''' <summary>Puts the edited name and regions into the recipe: rows removed remove their regions, new rows
            ''' add regions to the on-demand analysis.</summary>
            Public Sub Apply()
                Recipe.Name = txtName.Text.Trim()
                Dim kept = EditedRows().Select(Function(r) r.Tag).OfType(Of ROI)().ToList()
                For Each roi In Recipe.OnDemand.Descendants.OfType(Of ROI)().Where(Function(r) r.NormalizedRectangle IsNot Nothing AndAlso Not kept.Contains(r)).ToList()
                    roi.Parent.Children.Remove(roi)
                Next
                For Each row In EditedRows()
                    Dim name = Convert.ToString(row.Cells(0).Value).Trim()
                    Dim regionShape As Shape = If(row.Cells(1).Value Is Nothing, Shape.Rectangle, CType([Enum].Parse(GetType(Shape), CStr(row.Cells(1).Value)), Shape))
                    Dim r As New RectangleF(CInt(row.Cells(2).Value), CInt(row.Cells(3).Value), CInt(row.Cells(4).Value), CInt(row.Cells(5).Value))
                    Dim n As New NormalizedRectangleWithShape(name, regionShape, New NormalizedRectangle(r, mImageSize))
                    Dim roi = TryCast(row.Tag, ROI)
                    If roi Is Nothing Then
                        Recipe.OnDemand.Children.Add(New ROI(n))
                    Else
                        n.Angle = roi.NormalizedRectangle.Angle
                        roi.Name = name
                        roi.NormalizedRectangle = n
                    End If
                Next
            End Sub
        End Class

        ''' <summary>How RTA acquisitions save and report: SaveFileSettings is a FileSavingModeValue kept as a number,
        ''' as recipes store it; ReportContent is what the recipe report holds.</summary>
        Public Class RtaSettings
            Public Enum SaveFileSettingsValue
                None = FileSavingModeValue.NeverSave
                OnPassResult = FileSavingModeValue.OnPassResult
                OnFailResult = FileSavingModeValue.OnFailResult
                OnPassOrFailResult = FileSavingModeValue.OnPassOrFailResult
                OnWarningResult = FileSavingModeValue.OnWarningResult
                OnWarningOrFailResult = FileSavingModeValue.OnWarningOrFailResult
                OnPassOrFailOrWarningResult = FileSavingModeValue.OnPassOrFailOrWarningResult
            End Enum

            Public Property SaveFileSettings As Integer = FileSavingModeValue.NeverSave
            Public Property ReportSummary As Boolean
            Public Property ReportContent As OutputConfigRecipeReport.ContentValue = OutputConfigRecipeReport.ContentValue.None

            Private mControl As GroupBox

            Public Sub New()
            End Sub

            Public Sub New(Other As RtaSettings)
                SaveFileSettings = Other.SaveFileSettings
                ReportSummary = Other.ReportSummary
                ReportContent = Other.ReportContent
            End Sub

            ''' <summary>A panel that edits these settings.</summary>
            Public ReadOnly Property Control As Control
                Get
                    If mControl Is Nothing Then mControl = BuildControl()
                    Return mControl
                End Get
            End Property

            Private Function BuildControl() As GroupBox
                Dim box As New GroupBox With {.Text = "RTA Mode", .Size = New Size(360, 104)}
                Dim cboSave As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(120, 20), .Width = 225}
                cboSave.Items.AddRange({"Never", "On pass", "On fail", "On pass or fail", "On warning", "On warning or fail", "On pass, fail or warning"})
                cboSave.SelectedIndex = Math.Max(0, Math.Min(6, SaveFileSettings))
                Dim chkSummary As New CheckBox With {.Text = "Report summary", .Checked = ReportSummary, .Location = New Point(12, 48), .AutoSize = True}
                Dim cboContent As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(120, 72), .Width = 225}
                cboContent.Items.AddRange({"None", "Gauge results", "Region list", "Gauge results and region list"})
                cboContent.SelectedIndex = Math.Max(0, Math.Min(3, ReportContent))
                AddHandler cboSave.SelectedIndexChanged, Sub() SaveFileSettings = cboSave.SelectedIndex
                AddHandler chkSummary.CheckedChanged, Sub() ReportSummary = chkSummary.Checked
                AddHandler cboContent.SelectedIndexChanged, Sub() ReportContent = CType(cboContent.SelectedIndex, OutputConfigRecipeReport.ContentValue)
                box.Controls.AddRange({New Label With {.Text = "Save files", .Location = New Point(12, 23), .AutoSize = True}, cboSave, chkSummary,
                                       New Label With {.Text = "Report content", .Location = New Point(12, 75), .AutoSize = True}, cboContent})
                Return box
            End Function
        End Class

        ''' <summary>The gauge result summary: one row per analysed acquisition, one column per region gauge, graded
        ''' cells; it exports as CSV and resets. Closing it only hides it.</summary>
        Public Class GaugeResultTable
            Inherits Form

            Public Event TableReset(sender As Object)

            Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}

            Public Sub New()
                Text = "Gauge Result Summary"
                ClientSize = New Size(600, 300)
                ' A tool window: Close All Windows leaves it (under Mono a Close before it was ever shown would dispose it).
                FormBorderStyle = FormBorderStyle.SizableToolWindow
                grid.Columns.Add("Acquisition", "#")
                grid.Columns.Add("Time", "Time")
                Dim tools As New ToolStrip()
                tools.Items.Add("Export...", Nothing, AddressOf Export_Click)
                tools.Items.Add("Reset", Nothing, Sub() Reset())
                Controls.Add(grid)
                Controls.Add(tools)
            End Sub

            ''' <summary>Adds a row with the calculated gauges of the analysis and of every node below it.</summary>
            Public Sub AddRecipe(Recipe As AnalysisRecipe)
                Dim row = grid.Rows(grid.Rows.Add(grid.Rows.Count + 1, Date.Now.ToString("HH:mm:ss")))
                Dim nodes As New List(Of AnalysisRecipeBase) From {Recipe}
                nodes.AddRange(Recipe.Descendants)
                For Each node In nodes
                    For Each g In node.CalculatedGauges
                        Dim key = If(node.FullNameWithinRecipe = "", "", node.FullNameWithinRecipe & ": ") & g.GaugeDef.Name
                        If Not grid.Columns.Contains(key) Then grid.Columns.Add(key, key)
                        Dim cell = row.Cells(key)
                        cell.Value = g.FormattedValue
                        Select Case g.Result
                            Case AnalysisGaugeResult.GaugeResult.Fail : cell.Style.BackColor = Color.LightCoral
                            Case AnalysisGaugeResult.GaugeResult.Warning : cell.Style.BackColor = Color.Khaki
                            Case AnalysisGaugeResult.GaugeResult.Pass : cell.Style.BackColor = Color.LightGreen
                        End Select
                    Next
                Next
            End Sub

            Public Sub Reset()
                grid.Rows.Clear()
                While grid.Columns.Count > 2
                    grid.Columns.RemoveAt(2)
                End While
                RaiseEvent TableReset(Me)
            End Sub

            ''' <summary>Writes the table as comma-separated values.</summary>
            Public Sub Export(Filename As String)
                Dim quote = Function(v As Object) """" & Convert.ToString(v).Replace("""", """""") & """"
                Dim lines As New List(Of String) From {String.Join(",", grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) quote(c.HeaderText)))}
                For Each row As DataGridViewRow In grid.Rows
                    lines.Add(String.Join(",", row.Cells.Cast(Of DataGridViewCell)().Select(Function(c) quote(c.Value))))
                Next
                File.WriteAllLines(Filename, lines)
            End Sub

            Private Sub Export_Click(sender As Object, e As EventArgs)
                Using d As New SaveFileDialog With {.Title = "Export Gauge Results", .Filter = "CSV files (*.csv)|*.csv", .DefaultExt = "csv"}
                    If d.ShowDialog() = DialogResult.OK Then Export(d.FileName)
                End Using
            End Sub

            Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
                If e.CloseReason = CloseReason.UserClosing Then
                    e.Cancel = True
                    Hide()
                End If
                MyBase.OnFormClosing(e)
            End Sub
        End Class

    End Class

End Namespace
