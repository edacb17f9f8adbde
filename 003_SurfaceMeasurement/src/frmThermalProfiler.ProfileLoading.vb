Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports VelmeRel.Algorithms
Imports ZedGraph
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility
Imports VelmeRel.Utility.StringExtensions

Partial Public Class frmThermalProfiler
    Inherits System.Windows.Forms.Form

#Region "Oven Performance"
    ''' <summary>Bottom heater balance of the AXP2 oven: a preset, or Custom inner / outer limits.</summary>
    Public Enum AXP2OvenPerformanceValue
        ''' <summary>
        ''' Enum members count on from 0 in declaration order, so MaxHeating is 1,
        ''' TopBottomUniformity 2 and Custom 3; inserting or reordering members changes those
        ''' numbers.
        ''' </summary>
        Standard = 0
        MaxHeating
        TopBottomUniformity
        Custom
    End Enum

    ''' <summary>The maximum power (%) of the inner and outer bottom heaters.</summary>
    Public Class BottomHeaterInnerOuterMaxPower
        ''' <summary>
        ''' Set only in the constructor, after the range check, so an instance never changes once it
        ''' is made.
        ''' </summary>
        Private mInner As Integer
        Private mOuter As Integer

        ''' <summary>
        ''' Both limits must lie from 0 to 100 inclusive: (100, 0) is accepted, while (101, 50) or
        ''' (-1, 0) throws before either field is set.
        ''' </summary>
        Public Sub New(ByVal Inner As Integer, ByVal Outer As Integer)
            If Inner < 0 Or Inner > 100 Or Outer < 0 Or Outer > 100 Then
                Throw New ArgumentOutOfRangeException("Inner and Outer must be 0 to 100%.")
            End If
            mInner = Inner
            mOuter = Outer
        End Sub

        Public ReadOnly Property Inner As Integer
            Get
                Return mInner
            End Get
        End Property

        Public ReadOnly Property Outer As Integer
            Get
                Return mOuter
            End Get
        End Property
    End Class
#End Region

    ''' <summary>Matches Profile_DragDrop_Handler, which the drop posts with BeginInvoke.</summary>
    Private Delegate Sub DragDropDelegate(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

    ''' <summary>
    ''' Cache used by ActionIcon: an action's bitmap and icon are drawn on its first request, and
    ''' the stored Icon is returned on every later one.
    ''' </summary>
    Private mActionIcons As New Dictionary(Of ProfileActionValue, Icon)

#Region "Form Events"
    Private Sub frmThermalProfiler_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Part tracking may have been switched on or off in its own window since this form was last
        ' active; the live view then shows, or drops, the search area.
        If Not PartTrackingAvailable Then Exit Sub
        ' PartTrackingEnabledAtLastFormActivation keeps the state seen at the last activation, so
        ' the viewer is only changed and repainted when that state has actually changed.
        Dim enabled As Boolean = Globals.Singleton.PartTrackingForm.PartTrackingEnabled
        If enabled = PartTrackingEnabledAtLastFormActivation Then Exit Sub
        PartTrackingEnabledAtLastFormActivation = enabled
        If enabled Then
            ' Only the bounds of the tracker's first search area are shown in the live view.
            Globals.Singleton.ROIViewer.PartTrackingSearchAreaBounds = Globals.Singleton.PartTrackingForm.PartTracker.SearchArea(0).Bounds
        Else
            Globals.Singleton.ROIViewer.PartTrackingSearchAreaBounds = Nothing
        End If
        ' Repaints the viewer at once with the new or cleared search area.
        Globals.Singleton.ROIViewer.Refresh()
    End Sub

    Private Sub frmThermalProfiler_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only the user is refused; the program's own exit has already stopped the profile.
        If e.CloseReason = CloseReason.UserClosing AndAlso (ThermalProfiler.singleton.IsRunning OrElse Not RecipeProcessor.singleton.Idle) Then
            ' Cancelling keeps the form open, and the dialog below tells the user why.
            e.Cancel = True
            ' The dialog is built once and then reused; it is only rebuilt if it was never made or
            ' has since been disposed.
            If CantCloseDialog Is Nothing OrElse CantCloseDialog.IsDisposed Then
                CantCloseDialog = New VelmeRel.Controls.OkDialog
                CantCloseDialog.Text = "Thermal Profiler"
                ' AutoSize is off and the size is set by hand so the text wraps inside the 362 x
                ' 112 client area set below.
                Dim lbl As New System.Windows.Forms.Label With {.AutoSize = False, .Location = New Point(16, 16), .Size = New Size(330, 48),
                    .Text = "The Thermal Profiler cannot be closed while a profile is running or its results are being analyzed and saved."}
                CantCloseDialog.Controls.Add(lbl)
                CantCloseDialog.ClientSize = New Size(362, 112)
            End If
            ' Shown modally over this form, so the user has to acknowledge it before going on.
            CantCloseDialog.ShowDialog(Me)
            ' Leaving before CleanUp means a refused close keeps the shared viewers in this form.
            Exit Sub
        End If
        ' Takes the shared viewers out of this form before it disposes its controls.
        CleanUp()
    End Sub

    Private Sub frmThermalProfiler_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        ' Keeps the cooling control window placed relative to this form after a resize, starting
        ' from that window's current location; nothing happens when no cooling control form is
        ' held.
        If mfrmCoolingControl IsNot Nothing Then AdjustCoolingControlFormPosition(mfrmCoolingControl.Location)
    End Sub
#End Region

#Region "GUI Defaults"
    ''' <summary>Restores what the user chose last time: auto scroll, recent profiles and the error band label.</summary>
    Private Sub ApplyGUIdefaults()
        AutoScrollToolStripMenuItem.Checked = UserConfiguration.Singleton.ProfileTableAutoScroll
        ' Fills the in-memory recent list, which LoadProfile later adds to and exports back to the
        ' configuration.
        myRecentProfile.Import(UserConfiguration.Singleton.RecentProfile)
        ' With no control criteria there is no band to show, so the label reads n/a instead of a
        ' number.
        If UserConfiguration.Singleton.ControlCriteria = ThermalProfiler.ControlCriteria_t.NONE Then
            tsslErrorBand.Text = "Error Band: n/a"
        Else
            ' The band value is joined as text; for example, a value of 2 gives "Error Band: 2
            ' °C".
            tsslErrorBand.Text = "Error Band: " & UserConfiguration.Singleton.ErrorBand.val & " °C"
        End If
    End Sub

    ''' <summary>Separators and other non-menu items are left as they are.</summary>
    Private Sub EnableDropDownItems(ByVal MenuItem As ToolStripMenuItem, ByVal Enabled As Boolean)
        For Each item As ToolStripItem In MenuItem.DropDownItems
            If TypeOf item Is ToolStripMenuItem Then item.Enabled = Enabled
        Next
    End Sub
#End Region

#Region "Load Profile"
    ''' <summary>Returns the chosen profile file, or String.Empty when the user cancels.</summary>
    Private Function LaunchLoadDialog(ByVal InitialFilename As String, ByVal InitialDirectory As String, ByVal Title As String) As String
        ' Using disposes the dialog on every path, including the early Return of the chosen name.
        Using myDialog As New OpenFileDialog
            ' A blank or whitespace-only title falls back to "Load Profile".
            myDialog.Title = If(String.IsNullOrWhiteSpace(Title), "Load Profile", Title)
            myDialog.Filter = FileType.AssembleFileDialogFilter(InputProfile.SupportedFileType)
            ' The dialog itself refuses names that do not exist, so a returned path names an
            ' existing file.
            myDialog.CheckFileExists = True
            ' Older settings hold the profile file itself rather than its folder.
            If Not String.IsNullOrWhiteSpace(InitialDirectory) AndAlso System.IO.File.Exists(InitialDirectory) Then
                ' A saved path that names a file is replaced by the folder that contains it.
                InitialDirectory = System.IO.Path.GetDirectoryName(InitialDirectory)
            End If
            ' A blank or missing folder falls back to Velmerel\Thermal Profiler\Profiles under My
            ' Documents.
            If String.IsNullOrWhiteSpace(InitialDirectory) OrElse Not System.IO.Directory.Exists(InitialDirectory) Then
                InitialDirectory = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Velmerel", "Thermal Profiler", "Profiles")
            End If
            ' That fallback folder may not exist either; InitialDirectory then stays unset and the
            ' dialog chooses where it opens.
            If System.IO.Directory.Exists(InitialDirectory) Then myDialog.InitialDirectory = InitialDirectory
            If Not String.IsNullOrWhiteSpace(InitialFilename) Then myDialog.FileName = InitialFilename
            ' Any result other than OK, such as Cancel, drops through to the empty string below.
            If myDialog.ShowDialog(Me) = DialogResult.OK Then Return myDialog.FileName
        End Using
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads a profile file and shows it in the graph and table. The profile goes into the recipe
    ''' (the recipe tool's too, so it stays when the main window hands the recipe over again); DIC
    ''' stations without a recipe run it through DicRecipe. Returns False after telling the user why.
    ''' </summary>
    Public Function LoadProfile(ByVal Filename As String) As Boolean
        ' Refused before the file is even read, so nothing that is shown or held changes.
        If ThermalProfiler.singleton.IsRunning Then
            MessageBox.Show("A profile cannot be loaded while a profile is running.", "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Dim profile As InputProfile
        ' The file is parsed on its own first, so a bad file leaves the profile, graph and table
        ' that are already loaded untouched.
        Try
            profile = New InputProfile(Filename)
        Catch ex As Exception
            LogFile.error("ThermalProfiler", "Error loading " & Filename & ": " & ex.Message)
            MessageBox.Show("Cannot load" & vbCr & vbCr & Filename & vbCr & vbCr & ex.Message, "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        ' The Finally block restores the cursor on every path, including the early Return when no
        ' recipe is loaded.
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Craig and Merlin stations build their steps from the profile alone; every other
            ' equipment type imports the profile into a recipe and lets the Recipe property redraw
            ' everything.
            Select Case AnalysisEngine.singleton.Equipment
                Case AnalysisEngine.Equipment_t.Craig, AnalysisEngine.Equipment_t.Merlin
                    myLoadedInputProfile = profile
                    mAutomatedProfileActions = VelmeRel.ThermalProfile.Utility.AutomatedActions(profile)
                    ' DicRecipe turns the profile into a recipe for the processor, and the
                    ' processor's ProcessedProfile then supplies the steps that the table and
                    ' graph show.
                    RecipeProcessor.singleton.AkxRecipe = DicRecipe(profile)
                    myInputProfileSteps = RecipeProcessor.singleton.ProcessedProfile
                    ' Drops the output of any earlier run, because it belongs to a different input
                    ' profile.
                    myOutputProfile = Nothing
                    ' If another control has taken the first cell of the layout, it is removed and
                    ' the graph is put back at index 0, so the new profile is what shows.
                    If TableLayoutPanel1.Controls.Item(0) IsNot ZedGraphControl1 Then
                        TableLayoutPanel1.Controls.RemoveAt(0)
                        TableLayoutPanel1.Controls.Add(ZedGraphControl1, 0, 0)
                        TableLayoutPanel1.Controls.SetChildIndex(ZedGraphControl1, 0)
                    End If
                    ' Table and graph are both drawn from the same step list, so table row i is
                    ' step i.
                    LoadTable(myInputProfileSteps)
                    LoadGraph(myInputProfileSteps, "Input Profile: " & System.IO.Path.GetFileNameWithoutExtension(Filename))
                    ' On these stations, Start/Stop and Summary become usable only after a profile
                    ' has loaded.
                    StartStopToolStripMenuItem.Enabled = True
                    SummaryToolStripMenuItem.Enabled = True
                Case Else
                    Dim rec As akx_recipe = mRecipe
                    ' When the recipe tool holds a recipe, that recipe is used in place of the
                    ' form's own.
                    If mRecipeTool IsNot Nothing AndAlso mRecipeTool.Recipe IsNot Nothing Then rec = mRecipeTool.Recipe
                    If rec Is Nothing Then
                        MessageBox.Show("A recipe must be loaded before a profile.", "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    rec.ImportProfile(profile, rec.OnDemand)
                    ' Forgetting the current recipe makes the Recipe property reload graph, table and
                    ' tabs even when the same profile is loaded again.
                    mRecipe = Nothing
                    Me.Recipe = rec
            End Select
        Catch ex As Exception
            ' Any failure while building or showing the profile is logged and reported the same
            ' way as a parse error, and the file is then not added to the recent list.
            LogFile.error("ThermalProfiler", "Error loading " & Filename & ": " & ex.Message)
            MessageBox.Show("Cannot load" & vbCr & vbCr & Filename & vbCr & vbCr & ex.Message, "Thermal Profiler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' Reached only on success; the saved recent list is then replaced with the in-memory one
        ' and written out at once.
        myRecentProfile.Add(Filename)
        ' Clear followed by AddRange replaces the saved list as a whole instead of merging the
        ' two.
        UserConfiguration.Singleton.RecentProfile.Clear()
        UserConfiguration.Singleton.RecentProfile.AddRange(myRecentProfile.Export)
        UserConfiguration.Singleton.Save()
        Return True
    End Function
#End Region

#Region "Graph Load"
    Private Sub ClearGraph()
        ' Curves are emptied but not removed, so their names, colors and tags stay for LoadGraph
        ' to find by name.
        For Each curve As CurveItem In myPane.CurveList
            curve.Clear()
        Next
        myPane.Title.Text = String.Empty
        ' The default view is 0 to 600 s by 0 to 300 °C, and it stays when LoadGraph finds no
        ' points to scale to.
        myPane.XAxis.Scale.Min = 0.0
        myPane.XAxis.Scale.Max = 600.0
        myPane.YAxis.Scale.Min = 0.0
        myPane.YAxis.Scale.Max = 300.0
        ' AxisChange recalculates the axis layout for the new scales; Invalidate then asks for a
        ' repaint.
        ZedGraphControl1.AxisChange()
        ZedGraphControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws the desired profile and one marker per action. SET_TEMPERATURE steps go on the
    ''' Temperature curve, so its point i is acquisition (tab) i. A marker's Tag holds what its tool
    ''' tip shows: the action's parameters, else its value.
    ''' </summary>
    Private Sub LoadGraph(ByVal Steps As List(Of InputProfileStep), ByVal Title As String)
        ' Clearing first means points from a previous profile never mix with the new ones.
        ClearGraph()
        myPane.Title.Text = Title

        ' Thermocouples chosen at profile setup are drawn; the first always is.
        For Each curve As CurveItem In myPane.CurveList
            ' Only curves tagged with an Integer, a 1-based thermocouple number, are affected; tag
            ' 1 gives index 0, which is always drawn.
            If TypeOf curve.Tag Is Integer Then
                Dim tcIndex As Integer = CInt(curve.Tag) - 1
                curve.IsVisible = (tcIndex = 0) OrElse UserConfiguration.Singleton.ActiveThermocouple.Contains(tcIndex)
                ' The legend entry is shown or hidden together with its curve.
                curve.Label.IsVisible = curve.IsVisible
            End If
        Next

        ' With no steps, the graph stays cleared except for the new title.
        If Steps Is Nothing OrElse Steps.Count = 0 Then
            ZedGraphControl1.Invalidate()
            Exit Sub
        End If

        ' The desired curve is looked up by its label in the pane's curve list.
        Dim desired As CurveItem = myPane.CurveList("Desired Profile")
        ' The hidden indicator curve takes its name from the wait-for-temperature action plus
        ' "Indicator". It is created once, invisible and left out of the legend, the first time a
        ' load finds it missing.
        Dim witIndicatorName As String = ProfileActionValue.CommandWaitForTemperature.ToString & "Indicator"
        Dim witIndicator As CurveItem = myPane.CurveList(witIndicatorName)
        If witIndicator Is Nothing Then
            witIndicator = myPane.AddCurve(witIndicatorName, New PointPairList(), Color.Black, SymbolType.None)
            witIndicator.IsVisible = False
            witIndicator.Label.IsVisible = False
        End If

        ' The maximum starts at the lowest Single and the minimum at the highest, so the first
        ' setpoint replaces both.
        InputProfileMaxY = New PointF(0, Single.MinValue)
        InputProfileMinY = New PointF(0, Single.MaxValue)
        Dim lastX As Single = 0
        For Each s As InputProfileStep In Steps
            ' A step without a setpoint gives no point and no markers.
            If s.Setpoints.Count = 0 Then Continue For
            ' X is the step's elapsed time in seconds; y is its first setpoint in °C, and action
            ' markers sit on that same point.
            Dim x As Single = s.ElapsedTime.val_as(units.time.second)
            Dim y As Single = s.Setpoints(0).val_as(units.temperature.celsius)
            desired.AddPoint(x, y)
            lastX = Math.Max(lastX, x)
            If y > InputProfileMaxY.Y Then InputProfileMaxY = New PointF(x, y)
            If y < InputProfileMinY.Y Then InputProfileMinY = New PointF(x, y)

            ' Tracks which curves already have a marker for this step, so two actions of the same
            ' kind on one step do not stack two markers on the same point.
            Dim drawn As New List(Of String)
            For Each a As ProfileAction In s.ProfileActions
                ' SET_TEMPERATURE markers go on the Temperature curve, and every other action goes
                ' on the curve named after it; an action with no such curve is skipped.
                Dim curveName As String = If(a.Action = ProfileActionValue.SET_TEMPERATURE, ProfileActionValue.Temperature.ToString, a.Action.ToString)
                Dim curve As CurveItem = myPane.CurveList(curveName)
                If curve Is Nothing OrElse drawn.Contains(curveName) Then Continue For
                drawn.Add(curveName)
                Dim pp As New PointPair(x, y)
                ' The tag is what the marker's tooltip shows: the parameters when there are any,
                ' otherwise the value.
                If a.Parameters IsNot Nothing Then pp.Tag = a.Parameters Else pp.Tag = a.Value
                curve.AddPoint(pp)
                ' Wait-for-temperature markers are also copied, with the same tag, onto the hidden
                ' indicator curve.
                If a.Action = ProfileActionValue.CommandWaitForTemperature Then witIndicator.AddPoint(New PointPair(x, y) With {.Tag = pp.Tag})
            Next
        Next

        ' This holds only once at least one point was added; otherwise the defaults from
        ' ClearGraph stay.
        If InputProfileMaxY.Y >= InputProfileMinY.Y Then
            ' X rounds up to whole minutes, with at least 60: a last time of 250 s gives 300. Y
            ' pads by 10 °C and rounds to 50: a range of 25 to 245 °C gives 0 to 300, and a
            ' minimum of -30 gives -50.
            myPane.XAxis.Scale.Max = Math.Max(60, Math.Ceiling(lastX / 60.0) * 60)
            myPane.YAxis.Scale.Min = Math.Min(0, Math.Floor((InputProfileMinY.Y - 10) / 50.0) * 50)
            myPane.YAxis.Scale.Max = Math.Ceiling((InputProfileMaxY.Y + 10) / 50.0) * 50
        End If
        ZedGraphControl1.AxisChange()
        ZedGraphControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' The marker of an action on the graph: a small round icon with a letter. Start_Profile and
    ''' SET_TEMPERATURE have none (SET_TEMPERATURE shows on the Temperature curve) and throw.
    ''' </summary>
    Private Function ActionIcon(ByVal Action As ProfileActionValue) As Icon
        ' A cached icon is returned without drawing it again.
        If mActionIcons.ContainsKey(Action) Then Return mActionIcons(Action)
        ' The default letter is the first character of the action's name in upper case; the cases
        ' below replace it or only set the fill color, and actions not listed stay gray.
        Dim letter As String = Action.ToString.Substring(0, 1).ToUpper
        Dim fill As Color = Color.Gray
        Select Case Action
            Case ProfileActionValue.Start_Profile, ProfileActionValue.SET_TEMPERATURE
                ' The throw happens before anything is cached, so every later call for these
                ' actions throws as well.
                Throw New ArgumentException(Action.ToString & " has no graph icon.")
            Case ProfileActionValue.Temperature
                letter = "A" : fill = Color.DodgerBlue
            Case ProfileActionValue.PAUSE
                fill = Color.Goldenrod
            Case ProfileActionValue.EXHAUST_POWER
                fill = Color.Teal
            Case ProfileActionValue.CommandControllerConfiguration
                fill = Color.SlateGray
            Case ProfileActionValue.CommandWaitForTemperature
                fill = Color.DarkOrange
            Case ProfileActionValue.LowerSearchArea, ProfileActionValue.RaiseSearchArea
                fill = Color.SaddleBrown
            Case ProfileActionValue.MethodAcquisition
                fill = Color.RoyalBlue
            Case ProfileActionValue.SetCoolingValvePercent
                letter = "V" : fill = Color.SteelBlue
            Case ProfileActionValue.SetExternalHeaterPercent
                letter = "H" : fill = Color.Firebrick
        End Select

        Dim icon As Icon
        ' 32-bit ARGB leaves the corners outside the circle transparent, and IconFromBitmap turns
        ' that transparency into the icon's mask.
        Using bmp As New Bitmap(16, 16, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp), f As New Font("Arial", 7.0F, FontStyle.Bold), b As New SolidBrush(fill)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ' A 13-pixel circle inset by one pixel, so that the one-pixel outline fits inside
                ' the 16 x 16 bitmap.
                g.FillEllipse(b, 1, 1, 13, 13)
                g.DrawEllipse(Pens.Black, 1, 1, 13, 13)
                Dim sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                ' The letter is centered in the whole 16 x 16 square, not just in the circle.
                g.DrawString(letter, f, Brushes.White, New RectangleF(0, 0, 16, 16), sf)
            End Using
            icon = IconFromBitmap(bmp)
        End Using
        ' Only reached after the icon is built, so a failed draw caches nothing.
        mActionIcons.Add(Action, icon)
        Return icon
    End Function

    ''' <summary>A 32-bit icon file made in memory from a 16 x 16 bitmap (Icon.FromHandle is Windows only).</summary>
    Private Shared Function IconFromBitmap(ByVal Bmp As Bitmap) As Icon
        ' For 16 x 16 this is 1024 bytes of color data, at 4 bytes per pixel.
        Dim pixels As Integer = Bmp.Width * Bmp.Height * 4
        ' Mask rows use 1 bit per pixel, padded to a multiple of 32 bits: (16 + 31) \ 32 * 4 = 4
        ' bytes per row, or 64 bytes in all.
        Dim maskRow As Integer = ((Bmp.Width + 31) \ 32) * 4
        Using ms As New System.IO.MemoryStream, w As New System.IO.BinaryWriter(ms)
            ' Icon directory header: reserved 0, type 1 (icon) and an image count of 1.
            w.Write(CShort(0)) : w.Write(CShort(1)) : w.Write(CShort(1))
            ' Directory entry: width, height, 0 palette colors and a reserved byte. CByte throws
            ' for sizes above 255.
            w.Write(CByte(Bmp.Width)) : w.Write(CByte(Bmp.Height)) : w.Write(CByte(0)) : w.Write(CByte(0))
            ' One plane, 32 bits per pixel, an image size of 40 + 1024 + 64 = 1128 bytes for 16 x
            ' 16, and offset 22, which is the 6-byte header plus this 16-byte entry.
            w.Write(CShort(1)) : w.Write(CShort(32)) : w.Write(40 + pixels + maskRow * Bmp.Height) : w.Write(22)
            ' The 40-byte bitmap header follows. Its height is doubled because the color data and
            ' the mask are stacked in one image.
            w.Write(40) : w.Write(Bmp.Width) : w.Write(Bmp.Height * 2) : w.Write(CShort(1)) : w.Write(CShort(32))
            ' No compression, then the image size; the resolution and palette fields are left at
            ' zero.
            w.Write(0) : w.Write(pixels + maskRow * Bmp.Height) : w.Write(0) : w.Write(0) : w.Write(0) : w.Write(0)
            ' Rows are written bottom-up, as the bitmap format stores them, and each pixel is
            ' written in B, G, R, A order.
            For y As Integer = Bmp.Height - 1 To 0 Step -1
                For x As Integer = 0 To Bmp.Width - 1
                    Dim c As Color = Bmp.GetPixel(x, y)
                    w.Write(c.B) : w.Write(c.G) : w.Write(c.R) : w.Write(c.A)
                Next
            Next
            ' A mask bit is set, most significant bit first, for each fully transparent pixel; for
            ' example, x = 10 sets bit &H20 of byte 1.
            For y As Integer = Bmp.Height - 1 To 0 Step -1
                Dim mask(maskRow - 1) As Byte
                For x As Integer = 0 To Bmp.Width - 1
                    If Bmp.GetPixel(x, y).A = 0 Then mask(x \ 8) = mask(x \ 8) Or CByte(&H80 >> (x Mod 8))
                Next
                w.Write(mask)
            Next
            w.Flush()
            ' Rewound so that the Icon constructor reads the data from its first byte.
            ms.Position = 0
            Return New Icon(ms)
        End Using
    End Function
#End Region

#Region "Table Load"
    Private Sub ClearTable()
        mDataGridView.Rows.Clear()
    End Sub

    ''' <summary>One row per step, so row i is step i when the run's steps come in.</summary>
    Private Sub LoadTable(ByVal Steps As List(Of InputProfileStep))
        ' Old rows are removed even when Steps is Nothing, so the table then ends up empty.
        ClearTable()
        If Steps Is Nothing Then Exit Sub
        Dim rows As New List(Of DataGridViewRow)
        For Each s As InputProfileStep In Steps
            Dim row As New DataGridViewRow
            ' Gives the row one cell for each current column, which SetCell later finds by column
            ' index.
            row.CreateCells(mDataGridView)
            FillStepCells(row, s)
            rows.Add(row)
        Next
        mDataGridView.Rows.AddRange(rows.ToArray)
    End Sub

    ''' <summary>The step's cells plus what the oven measured, in the columns InitializeGraph made.</summary>
    Private Function OutputProfileStepToDataGridViewRow(ByVal Item As OutputProfileStep) As DataGridViewRow
        Dim row As New DataGridViewRow
        row.CreateCells(mDataGridView)
        ' Passed as an InputProfileStep, this fills the index, time, command and setpoint cells
        ' first.
        FillStepCells(row, Item)

        ' Celsius readings of the active thermocouples that have a value; they are used only for
        ' the Delta T spread.
        Dim readings As New List(Of Single)
        For Each column As DataGridViewColumn In mDataGridView.Columns
            ' Thermocouple columns carry their 1-based number, whatever they are called now.
            If TypeOf column.Tag Is Integer Then
                Dim tc As Integer = CInt(column.Tag) - 1
                ' Every thermocouple column gets text, "n/a" when there is no reading, but only
                ' active ones count toward Delta T.
                row.Cells(column.Index).Value = TemperatureText(Item, tc)
                If UserConfiguration.Singleton.ActiveThermocouple.Contains(tc) AndAlso HasReading(Item, tc) Then
                    readings.Add(Item.ProcessTemperatures(tc).val_as(units.temperature.celsius))
                End If
            End If
        Next
        ' The spread needs two or more readings: 180.2, 183.0 and 181.5 give "2.8", and with fewer
        ' readings the cell stays empty.
        If readings.Count > 1 Then SetCell(row, "Delta T", (readings.Max - readings.Min).ToString("F1"))
        ' The last process temperature is shown as the frame temperature; with no readings the
        ' index is -1, which gives "n/a".
        SetCell(row, "Frame Temperature", TemperatureText(Item, Item.ProcessTemperatures.Count - 1))

        ' Power output column names come from the temperature controller driver, PowerOutIndicies
        ' picks which outputs are shown, and outputs the step does not have are skipped.
        Dim names As List(Of String) = DriverMgr.singleton.drv_temperature_controller.power_out_names
        For Each i As Integer In PowerOutIndicies
            If i < Item.PowerOut.Count Then SetCell(row, names(i), Item.PowerOut(i).ToString("F0"))
        Next
        If Item.Position IsNot Nothing Then SetCell(row, "Position", Item.Position.ToString)
        SetCell(row, "THE", If(Item.TopHeaterEnabled, "On", "Off"))
        ' THFT is filled only when the step has a feedback thermocouple; otherwise the cell stays
        ' empty.
        If Item.TopHeaterFeedbackTC.HasValue Then SetCell(row, "THFT", Item.TopHeaterFeedbackTC.Value.ToString)
        SetCell(row, "THSO", Item.TopHeaterSetpointOffset.ToString("F0"))
        SetCell(row, "BHPOL", Item.BottomHeaterPowerOutputLimit.ToString("F0"))
        SetCell(row, "BHIMP", Item.BottomHeaterInnerMaxPower.ToString("F0"))
        SetCell(row, "BHOMP", Item.BottomHeaterOuterMaxPower.ToString("F0"))
        SetCell(row, "POL", Item.BottomHeaterPowerOutputLimit.ToString("F0"))
        Return row
    End Function

    Private Sub FillStepCells(ByVal Row As DataGridViewRow, ByVal Item As InputProfileStep)
        SetCell(Row, "Index", Item.StepIndex)
        ' Elapsed time in whole seconds; CInt rounds halves to even, so 12.5 s shows as 12.
        SetCell(Row, "Time", CInt(Item.ElapsedTime.val_as(units.time.second)))
        ' Actions are joined with commas, each followed by its value when it has one, for example
        ' "PAUSE, EXHAUST_POWER 50".
        SetCell(Row, "Command", String.Join(", ", Item.ProfileActions.Select(Function(a) a.Action.ToString & If(a.Value Is Nothing, "", " " & a.Value.ToString))))
        ' Only the first setpoint is shown, rounded to whole degrees.
        If Item.Setpoints.Count > 0 Then SetCell(Row, "Setpoint", Item.Setpoints(0).val_as(units.temperature.celsius).ToString("F0"))
    End Sub

    ''' <summary>Fills the cell of the column AddTableColumn (or InitializeTable) made for Name, if there is one.</summary>
    Private Sub SetCell(ByVal Row As DataGridViewRow, ByVal Name As String, ByVal Value As Object)
        ' The column name is "col" plus the camel-cased name; a name that has no column is skipped
        ' without an error.
        Dim columnName As String = "col" & Name.ToCamelCase
        If mDataGridView.Columns.Contains(columnName) Then Row.Cells(mDataGridView.Columns(columnName).Index).Value = Value
    End Sub

    Private Shared Function HasReading(ByVal Item As OutputProfileStep, ByVal Index As Integer) As Boolean
        ' False for a negative or out-of-range index, a missing reading, or a reading without a
        ' unit, so callers never index past the list.
        Return Index >= 0 AndAlso Index < Item.ProcessTemperatures.Count AndAlso Item.ProcessTemperatures(Index) IsNot Nothing AndAlso Not Item.ProcessTemperatures(Index).unit.is_none
    End Function

    Private Shared Function TemperatureText(ByVal Item As OutputProfileStep, ByVal Index As Integer) As String
        ' Every case that HasReading rejects shows as "n/a" instead of a number.
        If Not HasReading(Item, Index) Then Return "n/a"
        Return Item.ProcessTemperatures(Index).val_as(units.temperature.celsius).ToString("F1")
    End Function
#End Region

#Region "Profile Gauge Table"
    ''' <summary>
    ''' Shows a gauge's value, its pass / fail result and its process window index (how far the value
    ''' lies from nominal toward the limit). Rows of inactive thermocouples keep "Invalid".
    ''' </summary>
    Private Sub UpdateGaugeResultCell(ByVal Index As Integer, ByVal Gauge As ProfileGauge, ByVal Intermediate As Boolean, ByVal UpdateTime As Integer)
        ' Indexes outside the table are ignored instead of throwing.
        If Index < 0 OrElse Index >= dgvProfileGauges.RowCount Then Exit Sub
        ' Gauge thermocouple numbers are 1-based while ActiveThermocouple holds 0-based indexes,
        ' hence the minus one.
        If Not UserConfiguration.Singleton.ActiveThermocouple.Contains(Gauge.Thermocouple - 1) Then Exit Sub
        Dim row As DataGridViewRow = dgvProfileGauges.Rows(Index)
        Dim valueCell As DataGridViewCell = row.Cells(dgvProfileGauges.Columns("colGaugeValue").Index)
        Dim resultCell As DataGridViewCell = row.Cells(dgvProfileGauges.Columns("colGaugeResult").Index)
        Dim pwiCell As DataGridViewCell = row.Cells(dgvProfileGauges.Columns("colGaugePWI").Index)
        ' A final update makes the table savable, even if it has no value yet.
        If Not Intermediate Then tsmiSaveProfileGaugesTable.Enabled = True

        ' With no value yet, the value cell is cleared and the result and PWI cells keep what they
        ' had.
        If Gauge.Value Is Nothing Then
            valueCell.Value = String.Empty
            Exit Sub
        End If
        Dim value As Single = Gauge.Value.val
        valueCell.Value = value.ToString("F1")
        valueCell.ToolTipText = If(Intermediate, "Value at " & UpdateTime & " s", "Final value")
        valueCell.Style.ForeColor = If(Intermediate, Color.DimGray, Color.Black)

        ' A gauge with no logic has no pass or fail, so its result cell is left as it was.
        If Gauge.Logic <> ProfileGauge.LogicValue.none Then
            resultCell.Value = Gauge.Result.ToString
            Select Case Gauge.Result
                Case ProfileGauge.PassFailValue.Pass
                    resultCell.Style.BackColor = Color.LightGreen
                Case ProfileGauge.PassFailValue.Fail
                    resultCell.Style.BackColor = Color.LightCoral
                Case Else
                    resultCell.Style.BackColor = Color.Empty
            End Select
        End If

        ' PWI needs a nominal with a unit and a limit that differs from the nominal; otherwise the
        ' PWI cell is left unchanged and no division by zero happens.
        If Not Gauge.NominalResult.unit.is_none Then
            Dim nominal As Single = Gauge.NominalResult.val
            If Gauge.Limit <> nominal Then
                ' PWI = 100 × (value − nominal) / |limit − nominal|. With nominal 240 and limit
                ' 250, a value of 245 gives 50, 235 gives −50 and 252 gives 120.
                Dim pwi As Integer = CInt(100 * (value - nominal) / Math.Abs(Gauge.Limit - nominal))
                pwiCell.Value = pwi
                ' Outside the window (beyond the limit) has no shade of green.
                If Math.Abs(pwi) <= 100 Then pwiCell.Style.BackColor = PWIcolor(pwi) Else pwiCell.Style.BackColor = Color.LightCoral
            End If
        End If
    End Sub

    Private Sub ctxmnuProfileGauges_Opening(sender As Object, e As CancelEventArgs)
        ' Saving is offered only when the table has rows and no profile is running.
        tsmiSaveProfileGaugesTable.Enabled = dgvProfileGauges.RowCount > 0 AndAlso Not ThermalProfiler.singleton.IsRunning
    End Sub

    Private Sub tsmiHideProfileGaugesTable_Click(sender As Object, e As EventArgs)
        ' Collapsing the splitter's second panel hides the gauge table.
        mSplcDataGridViews.Panel2Collapsed = True
    End Sub

    Private Sub tsmiShowProfileGaugesTable_Click(sender As Object, e As EventArgs)
        ' The Opening handler checks the item while the table shows, so a click toggles it.
        mSplcDataGridViews.Panel2Collapsed = tsmiShowProfileGaugesTable.Checked
    End Sub

    ''' <summary>Writes the visible columns of the gauge table as tab separated text (.txt) or CSV (.csv).</summary>
    Private Sub tsmiSaveProfileGaugesTable_Click(sender As Object, e As EventArgs)
        Dim filename As String
        Using myDialog As New SaveFileDialog
            myDialog.Title = "Save Profile Gauges Table"
            myDialog.Filter = "Text Files (*.txt)|*.txt|CSV Files (*.csv)|*.csv"
            myDialog.OverwritePrompt = True
            ' Opens in the processor's actual save folder when that folder exists.
            If System.IO.Directory.Exists(RecipeProcessor.singleton.SavePathActual) Then myDialog.InitialDirectory = RecipeProcessor.singleton.SavePathActual
            ' The default file name starts with the test id from the metadata.
            myDialog.FileName = UserConfiguration.Singleton.Metadata.TestId & " Profile Gauges"
            ' Cancelling leaves before anything is written.
            If myDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            filename = myDialog.FileName
        End Using
        ' The format follows the extension, ignoring case; anything other than .csv is written tab
        ' separated.
        Dim csv As Boolean = System.IO.Path.GetExtension(filename).ToLower = ".csv"
        ' Only visible columns are written, in the order the user sees them (DisplayIndex), not
        ' the order they were created in.
        Dim columns As List(Of DataGridViewColumn) = dgvProfileGauges.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
        Dim field As Func(Of Object, String) = Function(v)
                                                   Dim s As String = If(v Is Nothing, String.Empty, v.ToString)
                                                   ' In CSV, a field holding a comma or a quote is
                                                   ' wrapped in quotes with its inner quotes doubled,
                                                   ' so a,b becomes "a,b"; tab-separated text is
                                                   ' written as it is.
                                                   If csv AndAlso (s.Contains(",") OrElse s.Contains("""")) Then s = """" & s.Replace("""", """""") & """"
                                                   Return s
                                               End Function
        Dim separator As String = If(csv, ",", vbTab)
        Try
            ' The dialog has already asked about overwriting, so the writer replaces any existing
            ' file.
            Using w As New System.IO.StreamWriter(filename)
                w.WriteLine(String.Join(separator, columns.Select(Function(c) field(c.HeaderText))))
                For Each row As DataGridViewRow In dgvProfileGauges.Rows
                    ' The header line uses HeaderText; each row writes its cell values, found by
                    ' column index, in the same column order.
                    w.WriteLine(String.Join(separator, columns.Select(Function(c) field(row.Cells(c.Index).Value))))
                Next
            End Using
        Catch ex As Exception
            ' Any error while writing is shown to the user, and the method then returns normally.
            MessageBox.Show("The table could not be saved." & vbLf & ex.Message, "Save Table Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

End Class
