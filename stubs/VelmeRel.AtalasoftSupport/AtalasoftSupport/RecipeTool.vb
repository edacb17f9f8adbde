' Stand-in for the maker's VelmeRel.AtalasoftSupport.RecipeTool: the recipe and region editing tool of the
' camera windows. It loads and saves akx_recipe files through Open/Save dialogs, shows the recipe's regions as
' annotations on the viewer it is given, lets the user add, delete, copy, paste, move, resize and edit them
' (context menu and editor dialog), writes their layout back into the recipe and raises its events.
Imports System.ComponentModel
Imports System.IO
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Recipe

Namespace VelmeRel.AtalasoftSupport

    Partial Public Class RecipeTool

        ''' <summary>Acquisition modes. The files name them in several generations: the manual (on-demand) mode,
        ''' and the run-time-analysis mode whose results are graded pass/warn/fail, summarised and saved by the
        ''' RTA settings. Names of one mode have one value.</summary>
        Public Enum ModeValue
            Manual = 0
            OnDemand = 0
            PerGauge = 0
            RTA = 1
            SingleRun = 1
            Pwf = 1
            PartWarpageAcquisition = 1
            Peak_to_Peak_Flatness = 1
            Simple = 1
            GaugeResultsOnly = 1
            RecipeSetup = 1
            Scan = 1
        End Enum

        ''' <summary>When an RTA acquisition's result files are saved.</summary>
        Public Enum FileSavingModeValue
            NeverSave = 0
            OnPassResult = 1
            OnFailResult = 2
            OnPassOrFailResult = 3
            OnWarningResult = 4
            OnWarningOrFailResult = 5
            OnPassOrFailOrWarningResult = 6
        End Enum

        Public Class UnsupportedRecipeException
            Inherits Exception
            Public Sub New(Message As String, Inner As Exception)
                MyBase.New(Message, Inner)
            End Sub
        End Class

        Public Event RegionSelectionChanged(sender As Object, SelectedAnnotations() As AnnotationUI)
        Public Event RegionLayoutChanged(sender As Object, SelectedAnnotations() As AnnotationUI)
        Public Event ZoomToRegion(sender As Object, Bounds As Rectangle)
        Public Event ContextMenu_NewRecipe_Click(sender As Object)
        Public Event RecipeLoading(sender As Object, Recipe As akx_recipe, e As CancelEventArgs)
        Public Event RecipeLoaded(sender As Object, Recipe As akx_recipe)
        Public Event SavingAkxRecipe(sender As Object, Recipe As akx_recipe)
        Public Event RecipeSaved(sender As Object, Recipe As akx_recipe)
        Public Event RecipeEditorDialogOpening(sender As Object, Recipe As akx_recipe, Dialog As EditRecipeDialogBase)
        Public Event RecipeEditorDialogClosed(sender As Object, Recipe As akx_recipe)
        Public Event Acquire(sender As Object)

        Public Const RecipeFileFilter As String = "Recipe files (*.akx_recipe)|*.akx_recipe|All files (*.*)|*.*"
        Public Const PartitionFileFilter As String = "Partition files (*.akx_partition)|*.akx_partition|All files (*.*)|*.*"
        Public Const TrackedPartsGroupName As String = "Tracked Parts"

        Public ReadOnly Property ContextMenuStrip As New ContextMenuStrip()
        Public ReadOnly Property Layer As New LayerAnnotation() With {.Name = "Recipe Regions"}
        Public Property Mode As ModeValue = ModeValue.Manual
        ''' <summary>The program builds the recipe itself: New and Load are not offered.</summary>
        Public Property IndependentRecipeMode As Boolean
        ''' <summary>Loaded recipes get a "Tracked Parts" group when they have none.</summary>
        Public Property IncludeTrackedPartsGroup As Boolean
        Public Property DFPmode As Boolean
        ''' <summary>New regions are named this prefix and a four-digit number.</summary>
        Public Property DefaultRoiPrefix As String = ""

        Private mRecipe As New akx_recipe()
        Private mViewer As AnnotateViewer
        Private mDirty As Boolean
        Private mLayoutSize As Size = New Size(1000, 1000)
        Private mClipboard As New List(Of NormalizedRectangleWithShape)
        Private ReadOnly mFileMenu As New ToolStripMenuItem("File")
        Private tsmiNew, tsmiLoad, tsmiDelete, tsmiCopy, tsmiPaste, tsmiZoom As ToolStripMenuItem

        Public Sub New()
            tsmiNew = New ToolStripMenuItem("New", Nothing, Sub() RaiseEvent ContextMenu_NewRecipe_Click(Me))
            tsmiLoad = New ToolStripMenuItem("Load...", Nothing, AddressOf tsmiLoad_Click)
            mFileMenu.DropDownItems.AddRange({tsmiNew, New ToolStripSeparator(), tsmiLoad,
                                              New ToolStripMenuItem("Save", Nothing, Sub() SaveRecipe()),
                                              New ToolStripMenuItem("Save As...", Nothing, Sub() SaveRecipeAs()),
                                              New ToolStripSeparator(),
                                              New ToolStripMenuItem("Import Partition...", Nothing, Sub() ImportPartition())})
            tsmiDelete = New ToolStripMenuItem("Delete Region", Nothing, Sub() DeleteSelectedRegions()) With {.ShortcutKeys = Keys.Delete}
            tsmiCopy = New ToolStripMenuItem("Copy", Nothing, Sub() CopySelectedRegions()) With {.ShortcutKeys = Keys.Control Or Keys.C}
            tsmiPaste = New ToolStripMenuItem("Paste", Nothing, Sub() PasteRegions()) With {.ShortcutKeys = Keys.Control Or Keys.V}
            tsmiZoom = New ToolStripMenuItem("Zoom to Region", Nothing, Sub() RaiseEvent ZoomToRegion(Me, dotAnnotateExtensions.Utility.Extents(SelectedRegions())))
            ContextMenuStrip.Items.AddRange({New ToolStripMenuItem("Edit Recipe...", Nothing, Sub() EditRecipe()), mFileMenu, New ToolStripSeparator(),
                                             New ToolStripMenuItem("Add Region...", Nothing, Sub() AddRegion()) With {.ShortcutKeys = Keys.Insert},
                                             tsmiDelete, tsmiCopy, tsmiPaste, tsmiZoom,
                                             New ToolStripMenuItem("Default ROI Prefix...", Nothing, AddressOf tsmiPrefix_Click)})
            AddHandler ContextMenuStrip.Opening, AddressOf ContextMenuStrip_Opening
            LayoutRegions()
        End Sub

#Region "Viewer and regions"
        ''' <summary>The viewer that shows the regions; they are drawn on Layer, added to its layers.</summary>
        Public Property Viewer As AnnotateViewer
            Get
                Return mViewer
            End Get
            Set(value As AnnotateViewer)
                If mViewer IsNot Nothing Then
                    UpdateRecipe()
                    mViewer.Annotations.Layers.Remove(Layer)
                    RemoveHandler mViewer.Annotations.SelectionChanged, AddressOf Viewer_SelectionChanged
                    RemoveHandler mViewer.KeyUp, AddressOf Viewer_KeyUp
                    If TypeOf mViewer Is AnnotateViewer2 Then RemoveHandler DirectCast(mViewer, AnnotateViewer2).ImageSizeChanged, AddressOf Viewer_ImageSizeChanged
                End If
                mViewer = value
                If mViewer IsNot Nothing Then
                    mViewer.Annotations.Layers.Add(Layer)
                    AddHandler mViewer.Annotations.SelectionChanged, AddressOf Viewer_SelectionChanged
                    AddHandler mViewer.KeyUp, AddressOf Viewer_KeyUp
                    If TypeOf mViewer Is AnnotateViewer2 Then AddHandler DirectCast(mViewer, AnnotateViewer2).ImageSizeChanged, AddressOf Viewer_ImageSizeChanged
                    UpdateRecipe()
                    LayoutRegions()
                End If
            End Set
        End Property

        ''' <summary>Whether the regions are shown.</summary>
        Public Property Visible As Boolean
            Get
                Return Layer.Visible
            End Get
            Set(value As Boolean)
                Layer.Visible = value
            End Set
        End Property

        ''' <summary>The region annotations, in recipe order.</summary>
        Public Function AnnotationRegions() As AnnotationRegionList
            Return New AnnotationRegionList(Layer.Items)
        End Function

        Public Class AnnotationRegionList
            Inherits List(Of AnnotationUI)
            Public Sub New(Items As IEnumerable(Of AnnotationUI))
                MyBase.New(Items)
            End Sub

            ''' <summary>The smallest image rectangle that holds every region.</summary>
            Public ReadOnly Property Extents As Rectangle
                Get
                    Return dotAnnotateExtensions.Utility.Extents(Me)
                End Get
            End Property
        End Class

        ''' <summary>The regions as they are laid out now, normalised to the image, named by their full name
        ''' within the recipe. Setting it makes the recipe's regions these (regions of the same name keep their
        ''' settings; others are added or removed).</summary>
        Public Property Regions As NormalizedRectangleWithShapeList
            Get
                Dim list As New NormalizedRectangleWithShapeList(True, NormalizedRectangleWithShapeList.ContentTypeEnum.ROI)
                For Each a In Layer.Items
                    list.Add(AtalasoftSupport.Utility.NormalizedAnnotation(a, mLayoutSize))
                Next
                Return list
            End Get
            Set(value As NormalizedRectangleWithShapeList)
                UpdateRecipe()
                Dim wanted = If(value Is Nothing, New List(Of NormalizedRectangleWithShape), value.Cast(Of NormalizedRectangleWithShape)().ToList())
                For Each roi In RecipeRegions()
                    If Not wanted.Any(Function(n) n.Name = roi.FullNameWithinRecipe) Then roi.Parent.Children.Remove(roi)
                Next
                For Each n In wanted
                    Dim roi = mRecipe.OnDemand.RoiFromFullNameWithinRecipe(n.Name)
                    If roi Is Nothing Then
                        mRecipe.OnDemand.Children.Add(New ROI(n))
                    Else
                        roi.NormalizedRectangle = n
                    End If
                Next
                mDirty = True
                LayoutRegions()
            End Set
        End Property

        ''' <summary>The ROIs of the recipe's on-demand analysis that the tool shows.</summary>
        Private Function RecipeRegions() As List(Of ROI)
            Return mRecipe.OnDemand.Descendants.OfType(Of ROI)().Where(Function(r) r.NormalizedRectangle IsNot Nothing).ToList()
        End Function

        Private Function SelectedRegions() As List(Of AnnotationUI)
            Return Layer.Items.Where(Function(a) a.Selected).ToList()
        End Function

        ''' <summary>The size of the image the regions are laid out on: the viewer's image, else the recipe's.</summary>
        Private Function ImageSize() As Size
            If mViewer IsNot Nothing AndAlso mViewer.Image IsNot Nothing Then Return mViewer.Image.Size
            If Not mRecipe.OnDemand.SourceSize.IsEmpty Then Return mRecipe.OnDemand.SourceSize
            Return mLayoutSize
        End Function

        ''' <summary>Rebuilds the region annotations from the recipe.</summary>
        Private Sub LayoutRegions()
            mLayoutSize = ImageSize()
            For Each a In Layer.Items
                RemoveHandler a.Moved, AddressOf Region_LayoutChanged
                RemoveHandler a.Resized, AddressOf Region_LayoutChanged
            Next
            Layer.Items.Clear()
            For Each roi In RecipeRegions()
                Dim n = roi.NormalizedRectangle
                Dim a = dotAnnotateExtensions.Utility.CreateAnnotation(n.Shape, roi.FullNameWithinRecipe, ImmutablePens.RegionOutline)
                Dim r = n.AbsoluteRectangleF(New SizeF(mLayoutSize.Width, mLayoutSize.Height))
                a.Location = r.Location
                a.Size = r.Size
                a.Rotation = n.Angle
                a.CanRotate = False
                a.CanMirror = False
                a.Tag = roi
                AddHandler a.Moved, AddressOf Region_LayoutChanged
                AddHandler a.Resized, AddressOf Region_LayoutChanged
                Layer.Items.Add(a)
            Next
        End Sub

        ''' <summary>Writes the regions' layout (moved or resized on the viewer) into the recipe's ROIs.</summary>
        Public Sub UpdateRecipe()
            For Each a In Layer.Items
                Dim roi = TryCast(a.Tag, ROI)
                If roi Is Nothing Then Continue For
                Dim n = AtalasoftSupport.Utility.NormalizedAnnotation(a, mLayoutSize)
                n.Name = roi.Name
                roi.NormalizedRectangle = n
            Next
        End Sub

        Private Sub Region_LayoutChanged(sender As Object, e As EventArgs)
            UpdateRecipe()
            mDirty = True
            RaiseEvent RegionLayoutChanged(Me, SelectedAnnotations())
        End Sub

        Private Function SelectedAnnotations() As AnnotationUI()
            If mViewer Is Nothing Then Return SelectedRegions().ToArray()
            Return mViewer.Annotations.SelectedAnnotations
        End Function

        ''' <summary>A hidden tool leaves the viewer's selection to its owner (the owner's other annotations).</summary>
        Private Sub Viewer_SelectionChanged(sender As Object, e As EventArgs)
            If Visible Then RaiseEvent RegionSelectionChanged(Me, SelectedAnnotations())
        End Sub

        ''' <summary>An arrow key nudges the selection (the window does it); the new layout goes to the recipe.</summary>
        Private Sub Viewer_KeyUp(sender As Object, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                    If SelectedRegions().Count > 0 Then Region_LayoutChanged(Me, EventArgs.Empty)
            End Select
        End Sub

        Private Sub Viewer_ImageSizeChanged(sender As Object, e As EventArgs)
            UpdateRecipe()
            LayoutRegions()
        End Sub
#End Region

#Region "Recipe"
        Public ReadOnly Property Recipe As akx_recipe
            Get
                Return mRecipe
            End Get
        End Property

        ''' <summary>Whether the recipe has changed since it was loaded or saved.</summary>
        Public ReadOnly Property Dirty As Boolean
            Get
                Return mDirty
            End Get
        End Property

        Public Sub SetDirty()
            mDirty = True
        End Sub

        ''' <summary>The gauges of the on-demand analysis and its regions, one of each name.</summary>
        Public Function CurrentGauges() As List(Of AnalysisGaugeDefinition)
            Dim nodes As New List(Of AnalysisRecipeBase) From {mRecipe.OnDemand}
            nodes.AddRange(mRecipe.OnDemand.Descendants)
            Dim gauges As New List(Of AnalysisGaugeDefinition)
            For Each g In nodes.SelectMany(Function(n) n.LocalGauges)
                If Not gauges.Any(Function(x) x.Name = g.Name) Then gauges.Add(g)
            Next
            Return gauges
        End Function

        ''' <summary>Makes Recipe the tool's recipe, unless a RecipeLoading handler cancels. AsNew makes it an
        ''' untitled recipe (no source file).</summary>
        Public Sub LoadRecipe(Recipe As akx_recipe, Optional AsNew As Boolean = False)
            Dim e As New CancelEventArgs()
            RaiseEvent RecipeLoading(Me, Recipe, e)
            If e.Cancel Then Return
            If AsNew Then Recipe.SourceFilename = ""
            If IncludeTrackedPartsGroup AndAlso Recipe.OnDemand.GroupFromFullNameWithinRecipe(TrackedPartsGroupName) Is Nothing Then
                Recipe.OnDemand.Children.Add(New Group(TrackedPartsGroupName))
            End If
            mRecipe = Recipe
            mDirty = False
            LayoutRegions()
            RaiseEvent RecipeLoaded(Me, Recipe)
        End Sub

        ''' <summary>Asks for a recipe file and loads it. A file that can't be read as a recipe throws
        ''' UnsupportedRecipeException.</summary>
        Public Sub LoadRecipe()
            Dim filename = LaunchLoadDialog("Load Recipe", RecipeFolder(), "")
            If filename = "" Then Return
            Dim loaded As akx_recipe
            Try
                loaded = New akx_recipe(filename)
            Catch ex As Exception
                Throw New UnsupportedRecipeException("'" & Path.GetFileName(filename) & "' is not a supported recipe: " & ex.Message, ex)
            End Try
            LoadRecipe(loaded)
        End Sub

        ''' <summary>Saves the recipe to its file, or asks for one when it has none.</summary>
        Public Sub SaveRecipe()
            If String.IsNullOrWhiteSpace(mRecipe.SourceFilename) Then
                SaveRecipeAs()
            Else
                Save(mRecipe.SourceFilename)
            End If
        End Sub

        Public Sub SaveRecipeAs()
            Using d As New SaveFileDialog With {.Title = "Save Recipe", .Filter = RecipeFileFilter, .DefaultExt = "akx_recipe",
                                                .InitialDirectory = RecipeFolder(), .FileName = Path.GetFileName(If(mRecipe.SourceFilename, ""))}
                If d.ShowDialog() = DialogResult.OK Then Save(d.FileName)
            End Using
        End Sub

        Private Sub Save(Filename As String)
            UpdateRecipe()
            RaiseEvent SavingAkxRecipe(Me, mRecipe)
            mRecipe.save(Filename)
            mDirty = False
            RaiseEvent RecipeSaved(Me, mRecipe)
        End Sub

        Private Function RecipeFolder() As String
            If Not String.IsNullOrWhiteSpace(mRecipe.SourceFilename) Then Return Path.GetDirectoryName(mRecipe.SourceFilename)
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Function

        ''' <summary>An Open dialog for a recipe file; the chosen file, or "" when cancelled.</summary>
        Public Shared Function LaunchLoadDialog(Title As String, InitialDirectory As String, Filename As String) As String
            Using d As New OpenFileDialog With {.Title = Title, .Filter = RecipeFileFilter, .InitialDirectory = InitialDirectory,
                                                .FileName = Filename, .CheckFileExists = True}
                Return If(d.ShowDialog() = DialogResult.OK, d.FileName, "")
            End Using
        End Function
#End Region

#Region "Context menu"
        Private Sub ContextMenuStrip_Opening(sender As Object, e As CancelEventArgs)
            Dim selected = SelectedRegions().Count > 0
            tsmiNew.Enabled = Not IndependentRecipeMode
            tsmiLoad.Enabled = Not IndependentRecipeMode
            tsmiDelete.Enabled = selected
            tsmiCopy.Enabled = selected
            tsmiZoom.Enabled = selected
            tsmiPaste.Enabled = mClipboard.Count > 0
        End Sub

        Private Sub tsmiLoad_Click(sender As Object, e As EventArgs)
            Try
                LoadRecipe()
            Catch ex As UnsupportedRecipeException
                MessageBox.Show(ex.Message, "Load Recipe Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Sub tsmiPrefix_Click(sender As Object, e As EventArgs)
            Dim answer = Prompt("Default ROI Prefix", "Prefix of the names of new regions:", DefaultRoiPrefix)
            If answer IsNot Nothing Then DefaultRoiPrefix = answer.Trim()
        End Sub

        ''' <summary>Asks for a line of text; Nothing when cancelled.</summary>
        Private Shared Function Prompt(Title As String, Question As String, Value As String) As String
            Using f As New Form With {.Text = Title, .ClientSize = New Size(320, 92), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                      .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
                Dim box As New TextBox With {.Text = Value, .Location = New Point(10, 30), .Width = 300}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(154, 60)}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(235, 60)}
                f.Controls.AddRange({New Label With {.Text = Question, .Location = New Point(10, 8), .AutoSize = True}, box, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                Return If(f.ShowDialog() = DialogResult.OK, box.Text, Nothing)
            End Using
        End Function

        ''' <summary>The next free region name: the prefix and a four-digit number.</summary>
        Private Function NextRegionName() As String
            Dim i = 1
            While mRecipe.OnDemand.Descendants.Any(Function(n) n.Name = DefaultRoiPrefix & i.ToString("D4"))
                i += 1
            End While
            Return DefaultRoiPrefix & i.ToString("D4")
        End Function

        Private Sub AddRegion(Name As String, Rectangle As NormalizedRectangleWithShape)
            UpdateRecipe()
            Rectangle.Name = Name
            mRecipe.OnDemand.Children.Add(New ROI(Rectangle))
            mDirty = True
            LayoutRegions()
            RaiseEvent RegionLayoutChanged(Me, SelectedAnnotations())
        End Sub

        ''' <summary>Asks for a name and adds a rectangular region in the middle of the image.</summary>
        Public Sub AddRegion()
            Dim name = Prompt("Add Region", "Name of the new region:", NextRegionName())
            If String.IsNullOrWhiteSpace(name) Then Return
            name = name.Trim()
            If mRecipe.OnDemand.Descendants.Any(Function(n) n.Name = name) Then
                MessageBox.Show("A region named '" & name & "' exists.", "Add Region", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            AddRegion(name, New NormalizedRectangleWithShape(New NormalizedRectangle(0.375F, 0.375F, 0.25F, 0.25F)))
        End Sub

        Private Sub DeleteSelectedRegions()
            UpdateRecipe()
            For Each a In SelectedRegions()
                Dim roi = TryCast(a.Tag, ROI)
                If roi IsNot Nothing AndAlso roi.Parent IsNot Nothing Then roi.Parent.Children.Remove(roi)
            Next
            mDirty = True
            LayoutRegions()
            RaiseEvent RegionLayoutChanged(Me, SelectedAnnotations())
        End Sub

        Private Sub CopySelectedRegions()
            mClipboard = SelectedRegions().Select(Function(a) AtalasoftSupport.Utility.NormalizedAnnotation(a, mLayoutSize)).ToList()
        End Sub

        ''' <summary>Adds the copied regions again under new names, moved 2% right and down.</summary>
        Private Sub PasteRegions()
            For Each c In mClipboard
                Dim r = c.AbsoluteRectangleF(New SizeF(1, 1))
                Dim n As New NormalizedRectangle(Math.Min(1 - r.Width, r.X + 0.02F), Math.Min(1 - r.Height, r.Y + 0.02F), r.Width, r.Height)
                AddRegion(NextRegionName(), New NormalizedRectangleWithShape(n, c.Shape))
            Next
        End Sub

        ''' <summary>Replaces the regions with those of a partition file (a region list's XML).</summary>
        Private Sub ImportPartition()
            Using d As New OpenFileDialog With {.Title = "Import Partition", .Filter = PartitionFileFilter, .InitialDirectory = RecipeFolder()}
                If d.ShowDialog() <> DialogResult.OK Then Return
                Try
                    Regions = NormalizedRectangleWithShapeList.FromXmlString(File.ReadAllText(d.FileName))
                Catch ex As Exception
                    MessageBox.Show("The partition could not be read: " & ex.Message, "Import Partition", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            End Using
            RaiseEvent RegionLayoutChanged(Me, SelectedAnnotations())
        End Sub

        ''' <summary>Opens the recipe editor; on OK its changes go into the recipe, and its Acquire button asks the
        ''' owner to acquire.</summary>
        Public Sub EditRecipe()
            UpdateRecipe()
            Using d As New EditRecipeDialog(mRecipe, mLayoutSize)
                RaiseEvent RecipeEditorDialogOpening(Me, mRecipe, d)
                If d.ShowDialog() = DialogResult.OK Then
                    d.Apply()
                    mDirty = True
                    LayoutRegions()
                End If
                RaiseEvent RecipeEditorDialogClosed(Me, mRecipe)
                If d.AcquireRequested Then RaiseEvent Acquire(Me)
            End Using
        End Sub
#End Region

    End Class

End Namespace
