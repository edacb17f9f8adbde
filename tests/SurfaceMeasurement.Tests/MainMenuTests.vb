Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports Velmerel.StudioControls

''' <summary>
''' The main window's menu jobs on the camera station, each through frmMain's own menu
''' items and keys. They share the camera-window tests' program (one program per test process).
''' </summary>
Partial Public Class CameraWindowTests

    Private Function Menu(Text As String) As ToolStripMenuItem
        Return P.OnUi(Function() DirectCast(CameraProgram.Item(P.Main.MainMenuStrip.Items, Text), ToolStripMenuItem))
    End Function

    ''' <summary>Chooses the menu item without waiting for it (it opens a modal dialog).</summary>
    Private Sub ChooseLater(Text As String)
        ' The item is looked up on the UI thread first, then its click is only posted with
        ' BeginInvoke, so the test thread returns while the modal dialog runs its own loop on the
        ' UI thread; the dialog is then handled by Answer.
        Dim item As ToolStripMenuItem = Menu(Text)
        P.Main.BeginInvoke(New Action(AddressOf item.PerformClick))
    End Sub

    ''' <summary>Answers the next modal dialog with Action and waits until it has.</summary>
    Private Sub Answer(Action As Action(Of Form))
        ' The event is set only after Action returns, so the 30-second wait covers the whole
        ' answer; if no dialog is handled in that time, the assertion fails the test.
        Dim done As New ManualResetEventSlim()
        P.OnNextDialog(Sub(d)
                           Action(d)
                           done.Set()
                       End Sub)
        Assert.True(done.Wait(TimeSpan.FromSeconds(30)), "No dialog opened.")
    End Sub

    ''' <summary>True once a message box with Caption was shown (the program's answers record each caption).</summary>
    Private Function Shown(Caption As String) As Boolean
        ' TryRemove consumes the caption, so a later call returns False until the box is shown
        ' again; tests call Shown once before an action to clear any earlier caption, then again
        ' to assert.
        Dim answer As Boolean
        Return P.Answers.TryRemove(Caption, answer)
    End Function

    ''' <summary>
    ''' Setting SelectedIndex in code does not raise SelectionChangeCommitted, which WinForms raises
    ''' only for a user's choice, so the protected handler is invoked through reflection to make the
    ''' window react as if the user had picked the entry.
    ''' </summary>
    Private Shared Sub Commit(Box As ComboBox, Index As Integer)
        Box.SelectedIndex = Index
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Box, {EventArgs.Empty})
    End Sub

    ''' <summary>F12 pressed in the main window.</summary>
    Private Sub PressF12()
        ' &H100 is the Win32 WM_KEYDOWN message with Keys.F12 as its wParam; PreProcessMessage
        ' runs the main window's key preprocessing on it as if the message loop had delivered the
        ' key.
        Dim key As Message = Message.Create(P.Main.Handle, &H100, New IntPtr(Keys.F12), IntPtr.Zero)
        P.Main.PreProcessMessage(key)
    End Sub

    Private Function Datafile() As String
        ' The simulated camera driver's Datafile property is the file it reports as its source,
        ' which M14 compares against the file paths it chose.
        Return P.OnUi(Function() CStr(DriverMgr.singleton.drv_camera().global_properties(ICameraDriver.PropertyName.Datafile).val))
    End Function

    <Fact>
    Public Sub M3_CloseAllWindowsClosesTheResultWindowsAndKeepsTheToolWindows()
        ' Measure with F12 gives at least one result window, and Save All is clicked before
        ' closing so that P.Results() is not empty.
        TwoRegions()
        P.Measure(AddressOf PressF12)
        P.OnUi(Sub() Menu("Save All").PerformClick())
        Assert.NotEmpty(P.Results())
        P.OnUi(Sub() Menu("&Close All Windows").PerformClick())
        P.WaitFor(Function() P.Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().Count = 0)
        ' Single requires exactly one child window whose title ends with " Height"; both it and
        ' the camera window must survive Close All Windows.
        Assert.True(P.OnUi(Function() P.Camera.Visible AndAlso P.Main.MdiChildren.Single(Function(c) c.Text.EndsWith(" Height")).Visible))
    End Sub

    <Fact>
    Public Sub M7_WindowMenuShowsCameraControlAndActivatesAListedResultWindow()
        Dim control As frmCameraControl = P.OnUi(Function() P.Main.MdiChildren.OfType(Of frmCameraControl)().Single())
        ' The original visibility is kept so the window can be hidden again afterwards, leaving
        ' the same state for later tests.
        Dim wasVisible As Boolean = P.OnUi(Function() control.Visible)
        P.OnUi(Sub() control.Hide())
        P.OnUi(Sub() Menu("Ca&mera Control").PerformClick())
        Assert.True(P.OnUi(Function() control.Visible))
        If Not wasVisible Then P.OnUi(Sub() control.Hide())
        TwoRegions()
        Dim result As frmMultiROIDIsplay = P.Measure(AddressOf PressF12)
        Try
            ' Windows without an item of their own are listed, numbered, when the menu opens.
            Dim window As ToolStripMenuItem = Menu("&Window")
            ' Opening and closing the drop-down makes the menu build its list; the match is an
            ' entry that starts with "&" and ends with a space followed by the result window's
            ' title.
            Dim listed As ToolStripItem = P.OnUi(Function()
                                                     window.ShowDropDown()
                                                     window.HideDropDown()
                                                     Return window.DropDownItems.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.Text IsNot Nothing AndAlso i.Text.StartsWith("&") AndAlso i.Text.EndsWith(" " & result.Text))
                                                 End Function)
            Assert.NotNull(listed)
            ' The camera window is activated first so that it is the click on the listed entry
            ' that makes the result window active, not its having just opened.
            P.OnUi(Sub() P.Camera.Activate())
            P.OnUi(Sub() listed.PerformClick())
            P.WaitFor(Function() P.Main.ActiveMdiChild Is result, 10)
            ' Window > Camera brings the open camera window back to the front.
            P.OnUi(Sub() Menu("C&amera").PerformClick())
            P.WaitFor(Function() P.Main.ActiveMdiChild Is P.Camera, 10)
        Finally
            ' The result window is closed even on failure so later tests do not find it among the
            ' MDI children.
            P.OnUi(Sub() result.Close())
        End Try
    End Sub

    <Fact>
    Public Sub M21_EngineEStopHoldsTheProgramUntilClearedAndFailuresShowOnlyOutsideIt()
        ' Counts the matching entries of P.Asked; a baseline is read first so that entries from
        ' earlier tests do not count.
        Dim failures = Function() P.Asked.Where(Function(c) c = "").Count()
        Dim before As Integer = failures()
        ' The stop runs on a pool thread, since the test expects this call to return only after
        ' the stop is cleared at the Finally below.
        Dim pressed As Task = Task.Run(Sub() DriverMgr.singleton.SimulateEStop(True, "Door opened."))
        Try
            P.WaitFor(Function() Application.OpenForms.OfType(Of frmEStop)().Any(Function(f) f.Visible AndAlso f.Message.Contains("Door opened.")), 10)
            ' A failure raised during the stop must return within 10 seconds and, per the next
            ' assertion, must not add to the count.
            Assert.True(Task.Run(Sub() DriverMgr.singleton.SimulateFailure("During the stop")).Wait(10000))
            Assert.Equal(before, failures())
        Finally
            ' Clearing in Finally releases the program even when an assertion fails, so later
            ' tests are not held by the stop.
            DriverMgr.singleton.SimulateEStop(False)
        End Try
        Assert.True(pressed.Wait(10000))
        Assert.False(P.OnUi(Function() Application.OpenForms.OfType(Of frmEStop)().Any(Function(f) f.Visible)))
        ' Once the stop is cleared, the same kind of failure must add to the count.
        Assert.True(Task.Run(Sub() DriverMgr.singleton.SimulateFailure("After it")).Wait(10000))
        Assert.True(failures() > before)
    End Sub

    <Fact>
    Public Sub M4_ManageGratingsAddsInFrequencyOrderRefusesAKnownSerialNumberAndRemoves()
        ' The grating list is persisted in this file, which the test reloads into fresh
        ' collections to check what was written.
        Dim file As String = ProgramRun.UserFolder(P.Root) & "\Gratings.xml"
        ' Fills the Add dialog: the one text box directly on the dialog gets the serial number and
        ' the single NumericUpDown the line frequency, then the named button is pressed.
        Dim add = Sub(Serial As String, Frequency As Integer, Button As String)
                      Answer(Sub(d)
                                 CameraProgram.Find(Of TextBox)(d).Single(Function(t) t.Parent Is d).Text = Serial
                                 CameraProgram.Find(Of NumericUpDown)(d).Single().Value = Frequency
                                 CameraProgram.Press(d, Button)
                             End Sub)
                  End Sub
        ChooseLater("Add...")
        add("G-2000", 2000, "OK")
        P.WaitFor(Function() GratingCollection.Singleton.IndexWithSerialNumber("G-2000") >= 0)
        ' The count after the first add is the baseline that the refused and cancelled adds must
        ' leave unchanged.
        Dim count As Integer = P.OnUi(Function() GratingCollection.Singleton.Count)
        Shown("Add Grating Error")
        ' The lower-case "g-2000" is expected to be refused as a known serial number; the dialog
        ' stays open after the error, so the next answer fills the same dialog with "G-50" and
        ' cancels it.
        ChooseLater("Add...")
        add("g-2000", 50, "OK")
        add("G-50", 50, "Cancel")
        Assert.True(Shown("Add Grating Error"))
        Assert.Equal(count, P.OnUi(Function() GratingCollection.Singleton.Count))

        ' A new collection is loaded from the file rather than the singleton, so the assertions
        ' check what was saved to disk.
        Dim saved As New GratingCollection()
        saved.Load(file)
        Assert.Equal(count, saved.Count)
        Assert.Equal("G-2000", saved.Last().SerialNumber)
        ' The saved order must equal the order by ascending line frequency.
        Assert.Equal(saved.OrderBy(Function(g) g.LineFrequency.val).Select(Function(g) g.SerialNumber), saved.Select(Function(g) g.SerialNumber))

        ' The submenu is opened before Enabled is read so that anything the menu does on opening
        ' has already run.
        P.OnUi(Sub() Menu("Manage Gratings").ShowDropDown())
        Assert.True(P.OnUi(Function() Menu("Remove...").Enabled))
        P.OnUi(Sub() Menu("Manage Gratings").HideDropDown())
        ChooseLater("Remove...")
        Answer(Sub(d)
                   ' Single requires exactly one list view with exactly one "G-2000" entry;
                   ' selecting it and pressing OK removes that grating.
                   CameraProgram.Find(Of ListView)(d).Single().Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "G-2000").Selected = True
                   CameraProgram.Press(d, "OK")
               End Sub)
        P.WaitFor(Function() GratingCollection.Singleton.IndexWithSerialNumber("G-2000") < 0)
        saved = New GratingCollection()
        saved.Load(file)
        Assert.Equal(count - 1, saved.Count)
    End Sub

    <Fact>
    Public Sub M5_OptionsOkWritesTheUserConfigurationAndTheEngineAndCancelChangesNothing()
        ' Fills the Options dialog's only NumericUpDown with the delay and its only ComboBox with
        ' the units, then presses the named button.
        Dim options = Sub(Delay As Integer, Unit As VelmeRel.Utility.Misc.ApplicationZunits, Button As String)
                          Answer(Sub(d)
                                     CameraProgram.Find(Of NumericUpDown)(d).Single().Value = Delay
                                     CameraProgram.Find(Of ComboBox)(d).Single().SelectedItem = Unit
                                     CameraProgram.Press(d, Button)
                                 End Sub)
                      End Sub
        ' The current units are kept so Finally can restore them.
        Dim units As VelmeRel.Utility.Misc.ApplicationZunits = P.OnUi(Function() UserConfiguration.Singleton.SamplePositionUnits)
        ChooseLater("Options...")
        options(500, VelmeRel.Utility.Misc.ApplicationZunits.um, "OK")
        P.WaitFor(Function() UserConfiguration.Singleton.DelayPerPhaseStep = 500)
        Try
            ' OK must carry the delay into the engine's phase-step settle time, and um must set
            ' the motion control's position unit to microns.
            Assert.Equal(500, P.OnUi(Function() CInt(ConfigMgr.singleton.global_properties(ConfigMgr.PropertyName.PHASE_STEP_SETTLE_TIME).val)))
            Assert.Equal(VelmeRel.Utility.Misc.ApplicationZunits.um, P.OnUi(Function() UserConfiguration.Singleton.SamplePositionUnits))
            Assert.Equal(VelmeRel.Utility.units.length.micron, P.OnUi(Function() Globals.Singleton.MotionControl.PositionUnit))
            ' The ">500<" text shows the saved XML file holds 500 as an element value.
            Assert.Contains(">500<", File.ReadAllText(ProgramRun.UserFolder(P.Root) & "\UserConfiguration.xml"))
            ChooseLater("Options...")
            ' Cancel with 900 must leave the delay at 500.
            options(900, units, "Cancel")
            Assert.Equal(500, P.OnUi(Function() UserConfiguration.Singleton.DelayPerPhaseStep))
        Finally
            ' Writes 250 and the original units back with OK, so later tests do not run with a 500
            ' delay or um units.
            ChooseLater("Options...")
            options(250, units, "OK")
        End Try
        P.WaitFor(Function() UserConfiguration.Singleton.SamplePositionUnits = units)
    End Sub

    <Fact>
    Public Sub M8_AboutNamesTheStationAndTheMissingDocumentsAreReported()
        Dim status As String = Nothing
        ChooseLater("&About...")
        Answer(Sub(d)
                   ' The About dialog is read through IfrmSplash for its Status text before it is
                   ' closed with OK.
                   status = DirectCast(d, VelmeRel.Utility.IfrmSplash).Status
                   CameraProgram.Press(d, "OK")
               End Sub)
        ' The equipment name loses its underscores, so an equipment named X_Y would give "Running
        ' on XY S/N 0001".
        Assert.Equal("Running on " & AnalysisEngine.singleton.Equipment.ToString.Replace("_", "") & " S/N 0001", status)
        ' Clears any earlier "Help Error" so that the next assertion sees only the one raised by
        ' User Manual.
        Shown("Help Error")
        P.OnUi(Sub() Menu("User Manual").PerformClick())
        Assert.True(Shown("Help Error"))
        P.OnUi(Sub() Menu("EULA").PerformClick())
        Assert.True(Shown("EULA Error"))
    End Sub

    <Fact>
    Public Sub M9_F12InTheMainWindowAcquiresAndShowsTheResult()
        TwoRegions()
        Dim result As frmMultiROIDIsplay = P.Measure(AddressOf PressF12)
        ' xUnit's precision 2 compares the Coplanarity of region B with 10 rounded to two decimal
        ' places.
        Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "B", "Coplanarity"), 2)
    End Sub

    <Fact>
    Public Sub M10_RecipeNewSaveAndLoadThroughTheFileMenu()
        ' TwoRegions returns the path of the two-region recipe that is loaded again later through
        ' Load....
        Dim two As String = TwoRegions()
        Dim created As String = Path.Combine(P.Root, "new.akx_recipe")
        Dim regions = Function() P.OnUi(Function() P.Camera.RecipeTool.AnnotationRegions().Select(Function(r) r.Name).ToList())
        P.OnUi(Sub() Menu("New").PerformClick())
        ' New leaves a recipe with the single region "0001".
        Assert.Equal({"0001"}, regions())
        ChooseLater("Save...")
        Answer(Sub(d)
                   ' The editable (DropDown) combo box of the file dialog is its file name box.
                   CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = created
                   CameraProgram.Press(d, "Save")
               End Sub)
        P.WaitFor(Function() File.Exists(created))
        ' The saved file must hold exactly one ROI, named "0001".
        Assert.Equal("0001", New akx_recipe(created).OnDemand.Descendants.OfType(Of ROI)().Single().Name)
        ChooseLater("Load...")
        Answer(Sub(d)
                   CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = two
                   CameraProgram.Press(d, "Open")
               End Sub)
        P.WaitFor(Function() P.Camera.RecipeTool.AnnotationRegions().Count = 2)
        Assert.Equal({"A", "B"}, regions())
        ' Loading must also pass the regions to the camera driver, whose region list must name A
        ' and B.
        Assert.Equal({"A", "B"}, P.OnUi(Function() DriverMgr.singleton.drv_camera().RegionOfInterest.Cast(Of NormalizedRectangleWithShape)().Select(Function(r) r.Name).ToList()))
    End Sub

    <Fact>
    Public Sub M11_AnEmptyRequiredMetadataFieldRefusesTheAcquisition()
        TwoRegions()
        P.OnUi(Sub() Menu("Metadata").PerformClick())
        Dim window As Form = P.OnUi(Function() P.Main.MdiChildren.OfType(Of frmMetadata)().Single())
        Assert.True(P.OnUi(Function() window.Visible))
        ' The window's first combo box is taken as the lot field, and its first check box is
        ' checked with it empty.
        Dim lot As ComboBox = P.OnUi(Function() CameraProgram.Find(Of ComboBox)(window).First())
        Try
            P.OnUi(Sub()
                       lot.Text = ""
                       CameraProgram.Find(Of CheckBox)(window).First().Checked = True
                   End Sub)
            Dim before As Integer = P.Results().Count
            Shown("Acquisition Error")
            ' F12 is pressed directly instead of through Measure, because no result is expected:
            ' the error box must appear and the number of results must not change.
            P.OnUi(AddressOf PressF12)
            Assert.True(Shown("Acquisition Error"))
            Assert.Equal(before, P.Results().Count)
            P.OnUi(Sub() lot.Text = "LOT-7")
            ' With the lot filled in, the same acquisition must succeed.
            Dim result As frmMultiROIDIsplay = P.Measure(AddressOf PressF12)
            ' After the acquisition the configuration's lot id is expected to be empty.
            Assert.Equal("", P.OnUi(Function() UserConfiguration.Singleton.Metadata.LotId))
        Finally
            ' Unchecking in Finally returns the metadata window to its earlier state for later
            ' tests.
            P.OnUi(Sub() CameraProgram.Find(Of CheckBox)(window).First().Checked = False)
        End Try
    End Sub

    <Fact>
    Public Sub M12_AutosaveSettingsRefuseAnInvalidTemplateAndTravelInTheRecipe()
        Dim two As String = TwoRegions()
        ' The output path template ends in the <OperatorId> token.
        Dim output As String = Path.Combine(P.Root, "Autosave") & "\<OperatorId>"
        ' Fills the Autosave Settings dialog: checks the Autosave and Gauge Results Table boxes,
        ' sets both templates by control name and presses OK.
        Dim fill = Sub(d As Form, Template As String)
                       CameraProgram.Find(Of CheckBox)(d).First(Function(c) c.Text.StartsWith("Autosave")).Checked = True
                       CameraProgram.Find(Of CheckBox)(d).First(Function(c) c.Text.StartsWith("Gauge Results Table")).Checked = True
                       CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.Name = "cmbFilenameTemplate").Text = Template
                       CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.Name = "cmbOutputPathTemplate").Text = output
                       CameraProgram.Press(d, "OK")
                   End Sub
        Shown("Autosave Settings Error")
        ChooseLater("Autosave Settings...")
        ' A filename template of "<LotId>" alone is expected to be refused with an error box,
        ' leaving autosave off and the dialog open for the next answer.
        Answer(Sub(d) fill(d, "<LotId>"))
        Try
            P.WaitFor(Function() P.Answers.ContainsKey("Autosave Settings Error"))
            Assert.False(P.OnUi(Function() UserConfiguration.Singleton.OnDemandAutosaveEnabled))
            ' "<LotId>_<RoiName>" is accepted, and each accepted template goes to the front of its
            ' recent list.
            Answer(Sub(d) fill(d, "<LotId>_<RoiName>"))
            P.WaitFor(Function() UserConfiguration.Singleton.OnDemandAutosaveEnabled)
            Assert.Equal("<LotId>_<RoiName>", P.OnUi(Function() UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate(0)))
            Assert.Equal(output, P.OnUi(Function() UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate(0)))
            Assert.True(P.OnUi(Function() UserConfiguration.Singleton.OnDemandAutosaveGaugeResultsTable))

            ' Save... is clicked directly rather than through ChooseLater, because the recipe
            ' already has a file and no dialog is answered; the saved recipe must then carry the
            ' filename template.
            P.OnUi(Sub() Menu("Save...").PerformClick())
            Assert.Equal("<LotId>_<RoiName>", New akx_recipe(two).AdditionalParameters("Autosave")("FilenameTemplate"))
            P.OnUi(Sub()
                       ' A different template is put in front before the recipe is reloaded, so
                       ' the assertion below shows that loading the recipe puts its own template
                       ' back in front.
                       UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate.Insert(0, "<TestId>_<RoiName>")
                       P.Camera.RecipeTool.LoadRecipe(New akx_recipe(two))
                   End Sub)
            Assert.Equal("<LotId>_<RoiName>", P.OnUi(Function() UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate(0)))
        Finally
            ' Autosave is turned off in Finally so later acquisitions do not write files.
            P.OnUi(Sub() UserConfiguration.Singleton.OnDemandAutosaveEnabled = False)
        End Try
    End Sub

    <Fact>
    Public Sub M13_RtaModeShowsTheGaugeSummaryOfEachAcquisitionWhichExportsAndResets()
        TwoRegions()
        ' The RTA Mode item is a toggle; while on, Gauge Result Summary is available.
        P.OnUi(Sub() Menu("RTA Mode").PerformClick())
        Try
            Assert.True(P.OnUi(Function() Menu("Gauge Result Summary").Available))
            P.OnUi(Sub() Menu("Gauge Result Summary").PerformClick())
            Dim summary As Form = P.OnUi(Function() P.Main.MdiChildren.OfType(Of VelmeRel.AtalasoftSupport.RecipeTool.GaugeResultTable)().Single())
            Dim grid As DataGridView = P.OnUi(Function() CameraProgram.Find(Of DataGridView)(summary).Single())
            ' The summary grid starts empty, and each F12 acquisition must add one row.
            Assert.Equal(0, P.OnUi(Function() grid.Rows.Count))
            P.Measure(AddressOf PressF12)
            P.Measure(AddressOf PressF12)
            Assert.Equal(2, P.OnUi(Function() grid.Rows.Count))
            Dim csv As String = Path.Combine(P.Root, "summary.csv")
            Dim tools As ToolStrip = P.OnUi(Function() CameraProgram.Find(Of ToolStrip)(summary).Single())
            ' Export opens a save dialog, so its click is posted with BeginInvoke, as in
            ' ChooseLater.
            P.Main.BeginInvoke(New Action(AddressOf CameraProgram.Item(tools.Items, "Export").PerformClick))
            Answer(Sub(d)
                       CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = csv
                       CameraProgram.Press(d, "Save")
                   End Sub)
            P.WaitFor(Function() File.Exists(csv))
            Dim lines As String() = File.ReadAllLines(csv)
            ' Three lines are the header and the two acquisitions' rows; the header names the
            ' gauge as "B: Coplanarity".
            Assert.Equal(3, lines.Length)
            Assert.Contains("B: Coplanarity", lines(0))
            P.OnUi(Sub() CameraProgram.Item(tools.Items, "Reset").PerformClick())
            Assert.Equal(0, P.OnUi(Function() grid.Rows.Count))
        Finally
            ' Clicking RTA Mode again turns it off, after which the summary item must no longer be
            ' available.
            P.OnUi(Sub() Menu("RTA Mode").PerformClick())
        End Try
        Assert.False(P.OnUi(Function() Menu("Gauge Result Summary").Available))
    End Sub

    ''' <summary>UserConfiguration's own reader, for the saved file.</summary>
    Private Class SavedSettings
        Inherits UserConfiguration
    End Class

    <Fact>
    Public Sub M14_SimulatedCameraLoadsTheChosenFileAndStepsThroughAFolderBeforeEachAcquisition()
        TwoRegions()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(P.Root, "Frames")).FullName
        Dim first As String = Path.Combine(folder, "a.akx_disp"), second As String = Path.Combine(folder, "b.akx_disp")
        Dim resolution As Drawing.Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
        ' StepPart's 400 by 300 frame becomes the first file, so the later assertion checks that
        ' loading it leaves the camera resolution unchanged.
        File.Move(CameraProgram.StepPart(folder, New Drawing.Size(400, 300)), first)   ' a file of another size than the camera's
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.akx_disp"), second)
        P.OnUi(Sub()
                   ' The recent lists are filled before the window opens, so index 1 of the file
                   ' combo box is the second file and index 0 of the folder combo box is the
                   ' folder.
                   UserConfiguration.Singleton.RecentSimulatedCameraSourceFile.InsertRange(0, {P.Part, second})
                   UserConfiguration.Singleton.RecentSimulatedCameraSourceFolder.Insert(0, folder)
                   Menu("Simulated Camera Settings").PerformClick()
               End Sub)
        Dim window As Form = P.OnUi(Function() P.Main.MdiChildren.OfType(Of frmSimulationSettings)().Single())
        Dim box = Function(Text As String) P.OnUi(Function() CameraProgram.Find(Of CheckBox)(window).First(Function(b) b.Text.StartsWith(Text)))
        Dim radio = Function(Text As String) P.OnUi(Function() CameraProgram.Find(Of RadioButton)(window).First(Function(b) b.Text.StartsWith(Text)))
        Dim combos As List(Of ComboBox) = P.OnUi(Function() CameraProgram.Find(Of ComboBox)(window))
        Dim fringe As CheckBox = box("Use File Grating"), noise As CheckBox = box("Show Camera Noise")
        Dim noisy As Boolean = P.OnUi(Function() noise.Checked)
        ' The file grating is turned off for the test and back on in Finally.
        P.OnUi(Sub() fringe.Checked = False)
        Try
            P.OnUi(Sub() Commit(combos(0), 1))
            Assert.Equal(second, Datafile())
            P.OnUi(Sub() noise.Checked = Not noisy)
            ' A separate UserConfiguration object reads the saved file, which must already hold
            ' the chosen file and the toggled noise setting.
            Dim saved As New SavedSettings()
            saved.Load(ProgramRun.UserFolder(P.Root) & "\UserConfiguration.xml", AnalysisEngine.Equipment_t.Thermoire)
            Assert.Equal(second, saved.RecentSimulatedCameraSourceFile(0))
            Assert.Equal(Not noisy, saved.SimulateLiveView)

            ' Switches to folder mode with the akx_disp filter and commits the folder.
            P.OnUi(Sub()
                       radio("Source Folder").PerformClick()
                       radio("akx_disp").PerformClick()
                       Commit(combos(1), 0)
                   End Sub)
            Dim used As New List(Of String)
            ' Each of the two acquisitions takes a file from the folder; their order is not
            ' asserted, so the sorted list must hold each file once.
            For i As Integer = 1 To 2
                Dim result As frmMultiROIDIsplay = P.Measure(AddressOf PressF12)
                used.Add(Datafile())
                ' The frame made by StepPart must give a maximum valid value of 10 to two decimal
                ' places.
                If used.Last() = first Then Assert.Equal(10.0F, DirectCast(result.Recipe.Descendants.OfType(Of ROI)().Single().Data, akx_disp).disp.valid_values().Max(), 2)
            Next
            Assert.Equal({first, second}, used.OrderBy(Function(f) f))
            Assert.Equal(resolution, P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution))
            ' A folder gone from the disk scans as empty.
            Directory.Delete(folder, True)
            P.OnUi(Sub() radio("akx_phase").PerformClick())
            ' Changing the filter scans the folder again, and the radio button's label carries the
            ' count of files found.
            Assert.Equal("Source Folder (0)", P.OnUi(Function() radio("Source Folder").Text))
        Finally
            ' Restores the file source, noise and grating, reloads P.Part into the simulated
            ' camera and hides the window.
            P.OnUi(Sub()
                       radio("File").PerformClick()
                       noise.Checked = noisy
                       fringe.Checked = True
                       P.Main.LoadSimulatedCameraImage(P.Part, True)
                       window.Hide()
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub M15_HomeShowsTheHomeDialogAndEscAbortsIt()
        ' Returns the visible home dialog or Nothing; SingleOrDefault throws if more than one is
        ' visible.
        Dim dialog = Function() Application.OpenForms.OfType(Of frmHomeDialog)().SingleOrDefault(Function(f) f.Visible)
        Dim stage As IMotionDriver = DriverMgr.singleton.drv_fringe_motion
        ' Homing starts from the middle of the travel, wherever the tests before left the grating.
        stage.abs_pos(New VelmeRel.Utility.Single_w_length(500, VelmeRel.Utility.units.length.mil), New VelmeRel.Utility.Single_w_length(400, VelmeRel.Utility.units.length.mil))
        ChooseLater("Home...")
        P.WaitFor(Function() dialog() IsNot Nothing)
        Try
            ' The key as the message loop hands it to the application's message filters.
            Dim escape As Message = P.OnUi(Function() Message.Create(dialog().Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero))
            ' The Boolean that FilterMessage returns is not checked; the test looks only for the
            ' dialog to close.
            P.OnUi(Function() Application.FilterMessage(escape))
            P.WaitFor(Function() dialog() Is Nothing, 5)
            ' Escape must abort homing, leaving the stage unhomed and the main window enabled
            ' again.
            Assert.False(P.OnUi(Function() stage.homed()))
            Assert.True(P.OnUi(Function() P.Main.Enabled))
        Finally
            ' Finally homes fully, waiting for the dialog to appear and then for it to close
            ' within 60 seconds, so the stage is left homed.
            ChooseLater("Home...")
            P.WaitFor(Function() dialog() IsNot Nothing)
            P.WaitFor(Function() dialog() Is Nothing, 60)
        End Try
        Assert.True(P.OnUi(Function() stage.homed()))
    End Sub

    <Fact>
    Public Sub M16_UtilizeGpuCoresTogglesTheGpuSetting()
        ' The starting setting is kept so that the second click can be checked against it.
        Dim enabled As Boolean = GPUSettings.EnableGPU
        P.OnUi(Sub() Menu("Utilize GPU Cores").PerformClick())
        Assert.Equal(Not enabled, GPUSettings.EnableGPU)
        ' The item's check mark must follow the setting.
        Assert.Equal(Not enabled, Menu("Utilize GPU Cores").Checked)
        P.OnUi(Sub() Menu("Utilize GPU Cores").PerformClick())
        Assert.Equal(enabled, GPUSettings.EnableGPU)
    End Sub

End Class
