Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Velmerel.StudioControls

''' <summary>
''' The camera station started once for the camera-window tests: questions are answered
''' from Answers (No when absent), and the next modal dialog by the action given to OnNextDialog.
''' The camera shows a part of known heights (StepPart).
''' </summary>
Public Class CameraProgram
    ''' <summary>
    ''' Each CameraProgram gets a fresh user-data folder from ProgramRun.NewUserData. The simulated
    ''' part, the recipes, the results, the pictures and the saved configuration of most tests are
    ''' written under it.
    ''' </summary>
    Public ReadOnly Root As String = ProgramRun.NewUserData()
    ''' <summary>
    ''' Answers is keyed by message-box caption. The question callback reads it on the UI thread
    ''' while tests write it from theirs, which is why it is a concurrent dictionary. A test must
    ''' set its caption to True before the action that asks it.
    ''' </summary>
    Public ReadOnly Answers As New ConcurrentDictionary(Of String, Boolean)
    ''' <summary>The captions of the message boxes answered, in order.</summary>
    Public ReadOnly Asked As New ConcurrentQueue(Of String)
    Public Main As frmMain
    Public Camera As frmCamera
    ''' <summary>The titles of the windows shown at the start.</summary>
    Public StartWindows As List(Of String)
    Public ReadOnly Part As String
    ''' <summary>
    ''' mDialog is the only field shared across threads: OnNextDialog sets it from a test thread,
    ''' and AnswerDialog reads and clears it on the UI thread.
    ''' </summary>
    Private mDialog As Action(Of Form)
    ''' <summary>
    ''' mShown and mShownAt track the dialog last seen and when it was first seen; mAnswered and
    ''' mAnsweredAt track the dialog handed to an answer, so that it can be cancelled if it stays
    ''' open.
    ''' </summary>
    Private mShown, mAnswered As Form
    Private mAnsweredAt, mShownAt As Date

    Public Sub New()
        ' Mono places per-user configuration under XDG_CONFIG_HOME, so the program's settings land
        ' in Root rather than the real user folder. The variable is set before the UI thread
        ' starts the program.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        ' The homing question comes up at start-up; any other caption not set here becomes False
        ' on first ask, because GetOrAdd stores the default.
        Answers("Homing Sequence Confirmation") = True
        Dim started As New ManualResetEventSlim()
        ' The program runs its own message loop on this thread: every message box goes through the
        ' first lambda, and the second runs once the main window is up.
        Dim ui As New Thread(Sub() ProgramRun.Run(Function(caption)
                                                      Asked.Enqueue(caption)
                                                      Return Answers.GetOrAdd(caption, False)
                                                  End Function,
                                                  Sub(m)
                                                      Main = m
                                                      ' Single throws unless exactly one camera window
                                                      ' exists among the MDI children, so start-up fails
                                                      ' loudly if the layout differs.
                                                      Camera = m.MdiChildren.OfType(Of frmCamera)().Single()
                                                      StartWindows = m.MdiChildren.Where(Function(c) c.Visible).Select(Function(c) c.Text).ToList()
                                                      ' A Windows Forms timer ticks on the thread that
                                                      ' created it, so AnswerDialog runs on the UI thread
                                                      ' every 100 ms and can touch open forms directly.
                                                      Dim dialogs As New Windows.Forms.Timer With {.Interval = 100}
                                                      AddHandler dialogs.Tick, AddressOf AnswerDialog
                                                      dialogs.Start()
                                                      ' Only after the fields above are set is the
                                                      ' constructor released, so Main and Camera are in
                                                      ' place before the first OnUi.
                                                      started.Set()
                                                  End Sub))
        ui.IsBackground = True
        ' Windows Forms dialogs need a single-threaded apartment; IsBackground lets the test
        ' process end without closing the program.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' The wait is bounded at two minutes.
        started.Wait(TimeSpan.FromMinutes(2))
        ' The part is drawn at the camera's own resolution, read on the UI thread, and then loaded
        ' as the simulated camera image.
        Part = StepPart(Root, OnUi(Function() DriverMgr.singleton.drv_camera().resolution))
        OnUi(Sub() Main.LoadSimulatedCameraImage(Part, True))
    End Sub

    ''' <summary>
    ''' A part whose upper half is 0 and lower half 10 µm high, a bright 1/4 x 1/4 block a little
    ''' right of and above its middle, seen through four phase-shifted frames of a 9.5 mil (241.3 µm) fringe.
    ''' </summary>
    Public Shared Function StepPart(Folder As String, Size As Size) As String
        ' Heights are indexed (row, column), i.e. (y, x), to match the loops below.
        Dim heights(Size.Height - 1, Size.Width - 1) As Single
        Dim part As New akx_disp() With {.FringeValue = New Single_w_length(241.3F, units.length.micron)}
        ' Four frames, k = 0..3, each with the fringe phase shifted by a further quarter turn
        ' (k·π/2).
        For k As Integer = 0 To 3
            Dim frame As New Bitmap(Size.Width, Size.Height)
            For y As Integer = 0 To Size.Height - 1
                For x As Integer = 0 To Size.Width - 1
                    ' The row half-way down (Height \ 2) is the first of the 10 µm half. For a
                    ' 480-row image, rows 0 to 239 are 0 and rows 240 to 479 are 10.
                    heights(y, x) = If(y < Size.Height \ 2, 0, 10)
                    ' The block is centred at (9/16 W, 7/16 H) with a half-size of W\8 by H\8. For
                    ' a 640 x 480 image that is x 281..439 and y 151..269.
                    Dim block As Boolean = Math.Abs(x - Size.Width * 9 \ 16) < Size.Width \ 8 AndAlso Math.Abs(y - Size.Height * 7 \ 16) < Size.Height \ 8
                    ' Intensity is a base of 80 (or 170 inside the block) plus
                    ' 30·cos(2π·height/241.3 + k·π/2), so values stay within 50..110 and 140..200.
                    ' A 10 µm height adds a phase of about 0.26 rad.
                    Dim v As Integer = CInt(If(block, 170, 80) + 30 * Math.Cos(2 * Math.PI * heights(y, x) / 241.3 + k * Math.PI / 2))
                    frame.SetPixel(x, y, Color.FromArgb(v, v, v))
                Next
            Next
            ' Intensity16 is built from each frame bitmap after every pixel has been set.
            part.intensity.Add(New Intensity16(frame))
        Next
        ' The displacement holds the true heights the analysis results are compared against.
        part.disp = New Displacement(heights, units.length.micron)
        Dim file As String = Path.Combine(Folder, "step.akx_disp")
        part.save(file)
        Return file
    End Function

    Public Function OnUi(Of T)(F As Func(Of T)) As T
        ' Control.Invoke runs F synchronously on the UI thread and rethrows its exceptions here.
        ' The boxed result is converted back to T.
        Return CType(Main.Invoke(F), T)
    End Function

    Public Sub OnUi(A As Action)
        Main.Invoke(A)
    End Sub

    ''' <summary>Answer answers the next modal dialog that opens (on the program's UI thread).</summary>
    Public Sub OnNextDialog(Answer As Action(Of Form))
        ' Only one answer is pending at a time; a second call before the dialog appears replaces
        ' the first.
        mDialog = Answer
    End Sub

    Private Sub AnswerDialog(sender As Object, e As EventArgs)
        ' A dialog that refused its answer is cancelled a second later, so that the test fails instead of waiting.
        If mAnswered IsNot Nothing AndAlso Date.Now > mAnsweredAt.AddSeconds(1) Then
            If mAnswered.Visible Then mAnswered.DialogResult = DialogResult.Cancel
            mAnswered = Nothing
        End If
        ' The answer is copied once per tick, so a concurrent OnNextDialog cannot change it
        ' between the checks and the call.
        Dim answer As Action(Of Form) = mDialog
        If answer Is Nothing Then Return
        ' Message boxes are excluded because the question callback answers them. The first other
        ' modal, visible form is the one answered.
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f.GetType().Name <> "MessageBoxForm")
        ' A dialog is answered once it has been seen shown for a second: its controls are then ready, and
        ' Mono's file dialog has made the thumbnails of its folder's images (a Save meanwhile hangs it).
        If dialog Is Nothing OrElse dialog IsNot mShown Then
            mShown = dialog
            mShownAt = Date.Now
            Return
        End If
        If Date.Now < mShownAt.AddSeconds(1) Then Return
        mDialog = Nothing
        mAnswered = dialog
        mAnsweredAt = Date.Now
        answer(dialog)
    End Sub

    ''' <summary>Waits (off the UI thread) until Done holds on the UI thread.</summary>
    Public Sub WaitFor(Done As Func(Of Boolean), Optional Seconds As Integer = 30)
        ' A Seconds of zero or less still evaluates Done once before throwing.
        Dim until As Date = Date.Now.AddSeconds(Seconds)
        ' Done runs on the UI thread through OnUi, while this thread sleeps 100 ms between checks.
        Do Until OnUi(Done)
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The controls of type T under Root (Root included).</summary>
    Public Shared Function Find(Of T As Control)(Root As Control) As List(Of T)
        Dim found As New List(Of T)
        ' Root is added before its descendants, depth first in Controls order. Tests rely on that
        ' order when they index the NumericUpDowns found (boxes(0), (2)).
        If TypeOf Root Is T Then found.Add(DirectCast(Root, T))
        For Each child As Control In Root.Controls
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    ''' <summary>The item of Items (or of their drop-downs) whose text starts with Text.</summary>
    Public Shared Function Item(Items As ToolStripItemCollection, Text As String) As ToolStripItem
        For Each i As ToolStripItem In Items
            ' Prefix matching means "Acquire" also matches a longer caption beginning with it;
            ' items are tried in order, each before its own drop-down.
            If i.Text.StartsWith(Text) Then Return i
            Dim menu As ToolStripDropDownItem = TryCast(i, ToolStripDropDownItem)
            If menu IsNot Nothing AndAlso menu.HasDropDownItems Then
                Dim inner As ToolStripItem = Item(menu.DropDownItems, Text)
                If inner IsNot Nothing Then Return inner
            End If
        Next
        ' Nothing is returned when no item matches, so a caller's PerformClick then fails with a
        ' NullReferenceException.
        Return Nothing
    End Function

    ''' <summary>The camera window's status-bar item whose text starts with Text.</summary>
    Public Function Status(Text As String) As ToolStripItem
        ' Only the camera window's first StatusStrip is searched.
        Return Item(Find(Of StatusStrip)(Camera).First().Items, Text)
    End Function

    ''' <summary>Clicks the button of Dialog whose text is Text.</summary>
    Public Shared Sub Press(Dialog As Control, Text As String)
        ' Button captions may carry "&" mnemonic markers, which are removed before comparing.
        ' First throws if no button matches.
        Find(Of Button)(Dialog).First(Function(b) b.Text.Replace("&", "") = Text).PerformClick()
    End Sub

    ''' <summary>Raises a protected event-raising method (OnMouseDown, OnKeyUp ...) of Target, as a user's input does.</summary>
    Public Shared Sub Raise(Target As Control, Method As String, e As EventArgs)
        ' GetMethod finds the method declared on Control; MethodInfo.Invoke still dispatches
        ' virtually, so an override on Target's own class runs.
        GetType(Control).GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, {e})
    End Sub

    ''' <summary>The result windows the program shows.</summary>
    Public Function Results() As List(Of frmMultiROIDIsplay)
        ' The MDI children are read on the UI thread, and the list is a snapshot.
        Return OnUi(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().ToList())
    End Function

    ''' <summary>Runs Start on the UI thread and returns the result window it opens, once analysed.</summary>
    Public Function Measure(Start As Action) As frmMultiROIDIsplay
        ' Windows already open are remembered by reference, so only a window opened by Start
        ' counts.
        Dim before As List(Of frmMultiROIDIsplay) = Results()
        OnUi(Start)
        ' A new result window counts as analysed once it is enabled and its Recipe is set.
        WaitFor(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().Any(Function(w) Not before.Contains(w) AndAlso w.Enabled AndAlso w.Recipe IsNot Nothing))
        Return Results().First(Function(w) Not before.Contains(w))
    End Function

    ''' <summary>A region's gauge value in microns.</summary>
    Public Shared Function Gauge(Recipe As AnalysisRecipe, Region As String, Name As String) As Single
        ' Single throws if the region or gauge name is missing or repeated.
        Return Recipe.Descendants.OfType(Of ROI)().Single(Function(r) r.Name = Region).CalculatedGauges.Single(Function(g) g.GaugeDef.Name = Name).Value.val_as(units.length.micron)
    End Function
End Class

''' <summary>The camera station, started once a process for the start, camera-window and menu tests.</summary>
<CollectionDefinition("Camera station")>
Public Class CameraStation
    Implements ICollectionFixture(Of CameraProgram)
End Class

''' <summary>The camera window's jobs on the camera station: each through the window's own menus, labels and dialogs.</summary>
<Collection("Camera station")>
Public Class CameraWindowTests

    Private ReadOnly P As CameraProgram

    Public Sub New(Program As CameraProgram)
        P = Program
    End Sub

    ''' <summary>Two regions over the part: A on its flat upper half, B across the step (rectangles are fractions of the image).</summary>
    Friend Shared Function TwoRegionsRecipe(Folder As String) As String
        Dim file As String = Path.Combine(Folder, "two.akx_recipe")
        ' A spans y 0.1..0.4, wholly in the 0-high upper half, so its coplanarity is 0. B spans y
        ' 0.3..0.9 across the step at 0.5, so it is 10.
        IO.File.WriteAllText(file, "<AkxRecipe Name=""Two regions""><OnDemand><AnalysisRecipe DataUnit=""micron"">" &
            "<ROI Name=""A""><Rectangle Type=""VelmeRel.Algorithms.NormalizedRectangleWithShape"" Shape=""Rectangle"" X=""0.1"" Y=""0.1"" Width=""0.8"" Height=""0.3"" />" &
            "<Gauge Kind=""Coplanarity"" Name=""Coplanarity"" Unit=""micron"" Precision=""2"" /></ROI>" &
            "<ROI Name=""B""><Rectangle Type=""VelmeRel.Algorithms.NormalizedRectangleWithShape"" Shape=""Rectangle"" X=""0.1"" Y=""0.3"" Width=""0.8"" Height=""0.6"" />" &
            "<Gauge Kind=""Coplanarity"" Name=""Coplanarity"" Unit=""micron"" Precision=""2"" /></ROI></AnalysisRecipe></OnDemand></AkxRecipe>")
        Return file
    End Function

    Private Function TwoRegions() As String
        Dim file As String = TwoRegionsRecipe(P.Root)
        ' Each test loads the recipe again, starting from the same two regions whatever the
        ' previous test left.
        P.OnUi(Sub() P.Camera.RecipeTool.LoadRecipe(New akx_recipe(file)))
        Return file
    End Function

    <Fact>
    Public Sub C2_AcquireShowsEachRegionsGaugesAndSavesTheirFiles()
        TwoRegions()
        Dim folder As String = Path.Combine(P.Root, "Results")
        P.OnUi(Sub()
                   ' Insert(0, …) puts the folder and name template first in the recent lists, so
                   ' autosave uses them. The "<RoiName>" template gives B.akx_disp for region B.
                   With UserConfiguration.Singleton
                       .OnDemandAutosaveEnabled = True
                       .OnDemandAutosaveFiletype = frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.DeltaData
                       .RecentOnDemandAutosaveOutputPathTemplate.Insert(0, folder)
                       .RecentOnDemandAutosaveFilenameTemplate.Insert(0, "<RoiName>")
                       .Metadata.LotId = "LOT-15"
                   End With
               End Sub)
        Try
            ' The measurement's grab (DAQ_RESULT) brings back a live view that was stopped.
            P.OnUi(Sub() DriverMgr.singleton.drv_camera().halt())
            Dim result As frmMultiROIDIsplay = P.Measure(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Acquire").PerformClick())
            Assert.Equal(0.0F, CameraProgram.Gauge(result.Recipe, "A", "Coplanarity"), 2)
            Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "B", "Coplanarity"), 2)
            ' FilesToSave reaching 0 shows the result window has finished its autosaves, not just
            ' started the B file.
            P.WaitFor(Function() File.Exists(Path.Combine(folder, "B.akx_disp")) AndAlso result.FilesToSave = 0)
            Dim saved As New akx_disp(Path.Combine(folder, "B.akx_disp"))
            Assert.Equal(10.0F, saved.disp.valid_values().Max(), 2)
            Assert.Equal("LOT-15", saved.metadata("LotId").val)
            Assert.True(P.OnUi(Function() DriverMgr.singleton.drv_camera().GrabbingContinuously))
        Finally
            P.OnUi(Sub()
                       ' Autosave and LotId are reset even on failure, so later tests sharing the
                       ' fixture measure without saving.
                       UserConfiguration.Singleton.OnDemandAutosaveEnabled = False
                       UserConfiguration.Singleton.Metadata.LotId = ""
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub C2_EditRecipeAcquireMeasuresWithTheRecipesGauges()
        TwoRegions()
        ' The answer is armed before the click, because the recipe editor opens as a modal dialog
        ' on the UI thread.
        P.OnNextDialog(Sub(d) CameraProgram.Press(d, "Acquire"))
        ' The "Acquire" pressed in the editor starts the measurement that Measure waits for.
        Dim result As frmMultiROIDIsplay = P.Measure(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Edit Recipe").PerformClick())
        Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "B", "Coplanarity"), 2)
    End Sub

    ''' <summary>The grating menu of the camera window's status bar.</summary>
    Private Function GratingMenu(Text As String) As ToolStripItem
        ' DirectCast throws if the Grating status item is not a split button.
        Return CameraProgram.Item(DirectCast(P.Status("Grating"), ToolStripSplitButton).DropDownItems, Text)
    End Function

    ''' <summary>The menu of the camera's viewer outside the standard mode (its one region).</summary>
    Private Function RegionMenu(Text As String) As ToolStripItem
        ' Single requires exactly one viewer in the camera window.
        Return CameraProgram.Item(CameraProgram.Find(Of VelmeRel.AtalasoftSupport.AnnotateViewer2)(P.Camera).Single().ContextMenuStrip.Items, Text)
    End Function

    <Fact>
    Public Sub C4_DaqFringeHeightCalibrationFindsTheFringeHeightOfTheOpticsAndSavesIt()
        ' The calibration's confirmation box is answered yes through Answers rather than
        ' OnNextDialog, since message boxes go through the question callback.
        P.Answers("Change DAQ Fringe Height") = True
        ' The grating is looked up by serial number later, because the calibration updates the
        ' collection's entry.
        Dim serial As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        P.OnUi(Sub() GratingMenu("Calibrate DAQ Fringe Height").PerformClick())
        Try
            P.OnUi(Sub() RegionMenu("Acquire").PerformClick())
            ' The part was drawn with a 241.3 µm (9.5 mil) fringe, so the calibration should find
            ' about 9.5 mil. The wait allows 60 seconds and a 0.2 mil tolerance.
            P.WaitFor(Function() Math.Abs(GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeHeight.val_as(units.length.mil) - 9.5) < 0.2, 60)
            Assert.Equal(9.5, ConfigMgr.singleton.Grating.FringeHeight.val_as(units.length.mil), 0)
            ' File menu and Grating button enabled again shows the window left its busy state.
            Assert.True(P.OnUi(Function() CameraProgram.Item(P.Main.MainMenuStrip.Items, "&File").Enabled AndAlso P.Status("Grating").Enabled))
        Finally
            ' The same menu item is clicked again to leave calibration mode, even if an assertion
            ' failed.
            P.OnUi(Sub() GratingMenu("Calibrate DAQ Fringe Height").PerformClick())
        End Try
        ' The Standard mode is checked after the Finally, so it covers the toggle back.
        Assert.Equal(frmCamera.ModeValue.Standard, P.OnUi(Function() P.Camera.Mode))
    End Sub

    <Fact>
    Public Sub C3_SaveFullFieldImageWritesThePictureWithItsRegionsInTheRememberedFolder()
        TwoRegions()
        ' The dialog opens in the folder of the last save, where the user names the file.
        Dim last As String = Directory.CreateDirectory(Path.Combine(P.Root, "Pictures")).FullName
        ' The dialog should open in this remembered folder; the answer sets only a file name.
        P.OnUi(Sub() UserConfiguration.Singleton.SaveImagePath = last)
        P.OnNextDialog(Sub(d)
                           ' Among the dialog's combo boxes, the editable one (DropDown style) is
                           ' taken as the file-name box.
                           CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = "field.png"
                           CameraProgram.Press(d, "Save")
                       End Sub)
        P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Save Full Field Image").PerformClick())
        Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
        Using picture As New Bitmap(Path.Combine(last, "field.png"))
            Assert.Equal(size, picture.Size)
            ' Region A's left side (at a tenth of the width) is drawn in colour over the grey picture.
            Dim x As Integer = CInt(size.Width * 0.1), y As Integer = CInt(size.Height * 0.25)
            ' The part is grey (R = G = B), so any pixel with R ≠ B among x-1..x+1 comes from the
            ' drawn region outline.
            Assert.Contains(Enumerable.Range(x - 1, 3).Select(Function(i) picture.GetPixel(i, y)), Function(c) c.R <> c.B)
        End Using
        ' The folder stays remembered because the file was saved into it.
        Assert.Equal(last, P.OnUi(Function() UserConfiguration.Singleton.SaveImagePath))
    End Sub

    <Fact>
    Public Sub C4_GratingButtonChoosesAGratingAndSavesItAsTheCurrentOne()
        Dim current As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        ' A grating with a known serial is added so the chooser has something to pick besides the
        ' current one.
        P.OnUi(Sub() GratingCollection.Singleton.Add(New Grating With {.SerialNumber = "G-200"}))
        Try
            P.OnNextDialog(Sub(d)
                               CameraProgram.Find(Of ListView)(d).Single().Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "G-200").Selected = True
                               CameraProgram.Press(d, "OK")
                           End Sub)
            P.OnUi(Sub() P.Status("Grating").PerformClick())
            Assert.Equal("G-200", P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber))
            ' Both the engine configuration and the user configuration must name the new grating.
            Assert.Equal("G-200", P.OnUi(Function() UserConfiguration.Singleton.Grating))
        Finally
            P.OnUi(Sub()
                       ' The previous grating is restored through the camera window first, then
                       ' G-200 is removed.
                       P.Camera.SetCurrentGrating(current)
                       GratingCollection.Singleton.RemoveAt(GratingCollection.Singleton.IndexWithSerialNumber("G-200"))
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub C4_FringeValueCalibrationOnABlockOfKnownStepOffersTheCalibratedValue()
        ' The calibration result box is answered yes, which accepts the calibrated value.
        P.Answers("Confirm Calibration Results") = True
        Dim serial As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        ' The value before calibration is the reference for the doubling checked below.
        Dim before As Single = P.OnUi(Function() ConfigMgr.singleton.Grating.FringeValue.val_as(units.length.mil))
        ' The block's step is 20 µm; the part's is 10 µm: the fringe value doubles.
        P.OnNextDialog(Sub(d)
                           ' The answer's 0.787 is the block step entered in the dialog.
                           CameraProgram.Find(Of NumericUpDown)(d).Single().Value = 0.787D
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() GratingMenu("Calibrate Fringe Value").PerformClick())
        Try
            P.Measure(Sub() RegionMenu("Acquire").PerformClick())
            ' The wait ends on any change; the assertion then checks it is twice the old value.
            P.WaitFor(Function() GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeValue.val_as(units.length.mil) <> before)
            Assert.Equal(2 * before, GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeValue.val_as(units.length.mil), 1)
        Finally
            ' The menu is clicked again to leave fringe-value calibration mode.
            P.OnUi(Sub() GratingMenu("Calibrate Fringe Value").PerformClick())
        End Try
    End Sub

    ''' <summary>UserConfiguration's own reader, for the saved file.</summary>
    Private Class SavedConfiguration
        Inherits UserConfiguration
    End Class

    <Fact>
    Public Sub C5_StatusLabelsEditTheSelectedRegionsThresholdAndOrientationAndTheSavedLateralResolution()
        TwoRegions()
        ' The status labels follow the selected region, so A alone is selected before its labels
        ' are read.
        P.OnUi(Sub() SelectOnly("A"))
        Assert.StartsWith("PAT: 0.0", P.OnUi(Function() P.Status("PAT").Text))
        P.OnNextDialog(Sub(d)
                           DirectCast(d, IfrmPhaseAmplitude).Threshold = 100
                           CameraProgram.Press(d, "OK")
                       End Sub)
        ' The dialog answered above opens on this click.
        P.OnUi(Sub() P.Status("PAT").PerformClick())
        Dim a As ROI = P.OnUi(Function() P.Camera.Recipe.OnDemand.RoiFromFullNameWithinRecipe("A"))
        ' The filter stores the dialog's 100 divided by 2047.5, checked to four decimals.
        Assert.Equal(100 / 2047.5F, a.LocalPhaseFilters.OfType(Of Filters.PhaseAmplitudeThresholdFilter)().Single().Threshold, 4)
        P.OnNextDialog(Sub(d)
                           DirectCast(d, frmOrientationDialog).Orientation.MeasuredSide = XYOrientation.MeasuredSide_t.Bottom
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Orientation").PerformClick())
        ' a is the same ROI object read before the orientation dialog, so the change is made in
        ' place on the recipe's region.
        Assert.Equal(XYOrientation.MeasuredSide_t.Bottom, a.MeasuredSide)
        Assert.Contains("Measured Side: Bottom", P.OnUi(Function() P.Status("Orientation").Text))

        ' With nothing selected, the Lateral Resolution label edits the program-wide value.
        P.OnUi(Sub() SelectOnly(Nothing))
        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of CheckBox)(d).Single().Checked = True
                           Dim boxes As List(Of NumericUpDown) = CameraProgram.Find(Of NumericUpDown)(d)
                           ' The two NumericUpDowns are taken in Find's order. The expected 0.05
                           ' mm/pixel equals 10 divided by 200.
                           boxes(0).Value = 200
                           boxes(1).Value = 10
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Lateral Resolution").PerformClick())
        Assert.Equal("Lateral Resolution: 0.05 mm/pixel", P.OnUi(Function() P.Status("Lateral Resolution").Text))
        P.OnUi(Sub() UserConfiguration.Singleton.Save())
        Dim saved As New SavedConfiguration()
        saved.Load(ProgramRun.UserFolder(P.Root) & "\UserConfiguration.xml", AnalysisEngine.Equipment_t.Thermoire)
        Assert.Equal("0.05 mm/pixel", saved.LateralResolution.ToString())

        P.OnUi(Sub() P.Camera.ZoomTool.Viewer.Zoom = 0.5)
        ' A viewer zoom of 0.5 shows as 50%.
        Assert.Equal("Zoom: 50%", P.OnUi(Function() P.Status("Zoom").Text))
    End Sub

    <Fact>
    Public Sub C6_ArrowKeysAndTheRoiLabelMoveAndSizeTheSelectedRegionAndTheCameraGetsTheNewLayout()
        TwoRegions()
        ' The viewer is where key-up events go; the form handles the arrow keys themselves.
        Dim viewer As Control = P.OnUi(Function() CameraProgram.Find(Of VelmeRel.AtalasoftSupport.AnnotateViewer2)(P.Camera).Single())
        Dim region As Atalasoft.Annotate.UI.AnnotationUI = P.OnUi(Function() P.Camera.RecipeTool.AnnotationRegions().First(Function(r) r.Name = "A"))
        P.OnUi(Sub() SelectOnly("A"))
        ' The region's position is read before the key press, to compare after.
        Dim x As Single = region.Location.X
        P.OnUi(Sub()
                   ' ProcessDialogKey is the form's non-public handler for navigation keys.
                   ' Calling it with Right moves the selected region one pixel right.
                   GetType(frmCamera).GetMethod("ProcessDialogKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(P.Camera, {Keys.Right})
                   ' The key-up that follows passes the new layout on to the camera.
                   CameraProgram.Raise(viewer, "OnKeyUp", New KeyEventArgs(Keys.Right))
               End Sub)
        Assert.Equal(x + 1, region.Location.X)
        Assert.StartsWith("Location: " & CInt(x + 1) & ",", P.OnUi(Function() P.Status("Location").Text))
        Dim camera As NormalizedRectangleWithShape = P.OnUi(Function() DriverMgr.singleton.drv_camera().RegionOfInterest.Cast(Of NormalizedRectangleWithShape)().First(Function(r) r.Name = "A"))
        ' The camera's region is stored normalised; at the camera resolution its left edge must be
        ' the moved x, rounded.
        Assert.Equal(CInt(x + 1), camera.AbsoluteRectangle(P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)).X)
        ' The trailing "*" in the title marks the recipe as changed.
        Assert.EndsWith("*", P.OnUi(Function() P.Camera.Text))

        P.OnNextDialog(Sub(d)
                           ' Index 2 in Find's depth-first order is taken to be the width box; 40
                           ' is the width expected below.
                           CameraProgram.Find(Of NumericUpDown)(d)(2).Value = 40
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Location").PerformClick())
        Assert.Equal(40.0F, region.Size.Width)
    End Sub

    <Fact>
    Public Sub C9_AccuracyCheckMeasuresTheStepBetweenItsTwoPlanes()
        ' The menu item is kept so the same item can be clicked again in Finally to leave the
        ' mode.
        Dim check As ToolStripMenuItem = P.OnUi(Function() DirectCast(CameraProgram.Item(P.Main.MainMenuStrip.Items, "Accuracy Check"), ToolStripMenuItem))
        P.OnUi(Sub() check.PerformClick())
        ' The mode's region is also the part-tracking search area: it is put back as it was.
        Dim region As Atalasoft.Annotate.UI.AnnotationUI = P.OnUi(Function() Annotation("Search Area"))
        ' The bounds are copied into a RectangleF, since the region itself will be resized.
        Dim bounds As RectangleF = P.OnUi(Function() New RectangleF(region.Location, region.Size))
        Try
            P.OnUi(Sub() RegionMenu("Square ROI Bounds").PerformClick())
            Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
            ' Square ROI Bounds makes the region half the image height on each side: for 480 rows,
            ' "Size: 240 x 240".
            Assert.EndsWith("Size: " & size.Height \ 2 & " x " & size.Height \ 2, P.OnUi(Function() P.Status("Location").Text))
            Dim result As frmMultiROIDIsplay = P.Measure(Sub() RegionMenu("Acquire").PerformClick())
            Assert.EndsWith("(Accuracy Check)", result.Text)
            ' The mode's one region is named "ROI". Its measured offset is the part's 10 µm step,
            ' to one decimal.
            Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "ROI", "Measured Offset"), 1)
        Finally
            P.OnUi(Sub()
                       ' The size is restored before the mode is left, as the existing comment
                       ' above explains.
                       region.Size = bounds.Size
                       check.PerformClick()
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub C10_OpenThermalProfilerOpensTheProfilerWindow()
        P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Open Thermal Profiler").PerformClick())
        ' The profiler may open asynchronously, so its window is polled for rather than checked at
        ' once.
        P.WaitFor(Function() Application.OpenForms.OfType(Of frmThermalProfiler)().Any(Function(f) f.Visible))
    End Sub

    <Fact>
    Public Sub CC1_CameraControlSetsTheExposureWithinItsRangeSavesItAndIsDisabledWhileTheEngineIsBusy()
        P.OnUi(Sub() P.Status("Camera Exposure").PerformClick())
        Dim control As frmCameraControl = P.OnUi(Function() Globals.Singleton.CameraControlWindow)
        Assert.True(P.OnUi(Function() control.Visible))
        ' The saturated pixels the box shows checked are coloured by the camera.
        Assert.True(P.OnUi(Function() control.ColorSaturatedPixels AndAlso DriverMgr.singleton.drv_camera().ShowSaturatedPixels))
        Dim box As NumericUpDown = P.OnUi(Function() CameraProgram.Find(Of NumericUpDown)(control).First())
        P.OnUi(Sub()
                   ' The text is typed and Enter raised, as a user's input is; 150 lies outside
                   ' the box's range.
                   box.Text = "150"
                   CameraProgram.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
               End Sub)
        ' Both the camera's shutter speed and the saved Iris setting end at 100.
        Assert.Equal(100.0F, P.OnUi(Function() CSng(DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val)))
        Assert.Equal(100.0F, P.OnUi(Function() UserConfiguration.Singleton.Iris))
        P.OnUi(Sub() control.DualExposureEnabled = True)
        ' Enabling dual exposure changes the camera's shutter speed to 25.
        Assert.Equal(25.0F, P.OnUi(Function() CSng(DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val)))
        P.OnUi(Sub() control.DualExposureEnabled = False)

        Assert.False(P.OnUi(Function()
                                ' Acquire is started on the UI thread, and the window is read in
                                ' the same call, so it is caught while the engine is busy.
                                P.Camera.Acquire(frmCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                                Return control.Enabled
                            End Function))
        ' The window is enabled again once the acquisition ends.
        P.WaitFor(Function() control.Enabled)
    End Sub

    <Fact>
    Public Sub H1_HeightWindowJogsAtTheChosenSpeedResetsAndMovesTheStage()
        Dim motion As MotionControl = P.OnUi(Function() Globals.Singleton.MotionControl)
        ' The stage is read directly from the driver, off the UI thread.
        Dim stage As Drivers.IMotionDriver = DriverMgr.singleton.drv_part_motion()
        Dim jog As Button = P.OnUi(Function() CameraProgram.Find(Of Button)(motion.Control).Single(Function(b) b.Text = "Jog Up"))
        Dim start As Single = stage.rel_pos().val_as(units.length.mil)
        P.OnUi(Sub() CameraProgram.Raise(jog, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        ' A mouse-down held for one second at 30 mil/s should move about 30 mil; the 20–45 range
        ' allows for timing.
        Thread.Sleep(1000)
        P.OnUi(Sub() CameraProgram.Raise(jog, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        ' Medium is 30 mil/s.
        Assert.InRange(stage.rel_pos().val_as(units.length.mil) - start, 20.0F, 45.0F)
        ' After the reset the relative position counts from zero, so the move of 100 should end at
        ' 100.
        P.OnUi(Sub() CameraProgram.Press(motion.Control, "Reset Rel Pos To Zero"))
        P.OnUi(Sub()
                   CameraProgram.Find(Of NumericUpDown)(motion.Control).First().Value = 100
                   CameraProgram.Press(motion.Control, "Move")
               End Sub)
        ' The move returns once the stage is there (the main window is disabled meanwhile).
        Assert.Equal(100.0F, stage.rel_pos().val_as(units.length.mil), 2)
        Dim grid As DataGridView = P.OnUi(Function() CameraProgram.Find(Of DataGridView)(motion.Control).Single())
        ' The grid's second row shows the relative position; it updates after the move returns.
        P.WaitFor(Function() CStr(grid.Rows(1).Cells(1).Value) = "100")

        stage.home_async()
        ' home_async is polled until it finishes, then CheckIfHomed lets the window see the homed
        ' stage.
        P.WaitFor(Function() stage.home_finished)
        P.OnUi(Sub()
                   motion.CheckIfHomed()
                   motion.MeasurementPosition = New Single_w_length(250, units.length.mil)
                   ' The "Move To Req…" choice makes Move go to MeasurementPosition instead of a
                   ' relative distance.
                   CameraProgram.Find(Of RadioButton)(motion.Control).Single(Function(r) r.Text.StartsWith("Move To Req")).Checked = True
                   CameraProgram.Press(motion.Control, "Move")
               End Sub)
        ' The first grid row shows the absolute position, which must reach 250 mil within 0.01.
        P.WaitFor(Function() Math.Abs(stage.abs_pos().val_as(units.length.mil) - 250) < 0.01 AndAlso CStr(grid.Rows(0).Cells(1).Value) = "250")
        ' In millimetres the required 200 mil shows as "5"; the stage still goes to 200 mil.
        Dim unit As units.length = P.OnUi(Function() motion.PositionUnit)
        Try
            P.OnUi(Sub()
                       motion.PositionUnit = units.length.millimeter
                       motion.MeasurementPosition = New Single_w_length(200, units.length.mil)
                       CameraProgram.Press(motion.Control, "Move")
                   End Sub)
            ' Move goes to 200 mil whatever unit is shown.
            Assert.Equal(200.0F, stage.abs_pos().val_as(units.length.mil), 1)
        Finally
            P.OnUi(Sub() motion.PositionUnit = unit)
        End Try
    End Sub

    <Fact>
    Public Sub H1_MisumiHeightWindowShowsTheAbsolutePositionAndReportsAMoveOutOfTravel()
        ' The Misumi stage needs its own Engine.xml, so this test runs a child process with a user
        ' folder of its own.
        Dim root As String = ProgramRun.NewUserData()
        Dim engine As String = Path.Combine(root, "Engine.xml")
        ' A 50 mm travel starting at 20 mm puts the second move (40 mm up) past the end of travel.
        Call <Engine><Equipment>AkroTemp1</Equipment><Device Type="MisumiStage" Port="COM2" Travel="50 mm" Position="20 mm"/></Engine>.Save(engine)
        Dim results As String = Path.Combine(root, "height.txt")
        ' The child runs CameraRun.MisumiHeight with the results file as its one argument.
        ExitRun.RunChild("CameraRun.MisumiHeight", root, engine, Args:="""" & results & """")
        ' The child's output is the failure message if no results file was written.
        Assert.True(File.Exists(results), ExitRun.Output(root))
        ' Down 10 mm (the far direction) from 20 mm; then up 40 mm, below the bottom of travel.
        Assert.Equal("30.00,True,Move,30.00", File.ReadAllText(results))
    End Sub

    ''' <summary>The annotation named Name on the camera's viewer.</summary>
    Private Function Annotation(Name As String) As Atalasoft.Annotate.UI.AnnotationUI
        ' All layers are searched; First throws if no annotation has that name.
        Return P.Camera.ZoomTool.Viewer.Annotations.Layers.Cast(Of Atalasoft.Annotate.UI.LayerAnnotation)().SelectMany(Function(l) l.Items).First(Function(a) a.Name = Name)
    End Function

    ''' <summary>Selects the viewer's annotation named Name alone (none for Nothing), as a click on it does.</summary>
    Private Sub SelectOnly(Name As String)
        For Each a As Atalasoft.Annotate.UI.AnnotationUI In P.Camera.ZoomTool.Viewer.Annotations.Layers.Cast(Of Atalasoft.Annotate.UI.LayerAnnotation)().SelectMany(Function(l) l.Items)
            ' Setting Selected directly stands for a click; every annotation is set, so earlier
            ' selections are cleared.
            a.Selected = a.Name = Name
        Next
    End Sub

    Private Function CameraField(Name As String) As Object
        ' Reads a non-public field of the camera window by name; a renamed field makes GetField
        ' return Nothing.
        Return GetType(frmCamera).GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(P.Camera)
    End Function

    <Fact>
    Public Sub C7_PartTrackingTakesTheOutlinedModelTracksThePartAndSavesIt()
        TwoRegions()
        ' From behind the part-tracking licence check (the stand-in refuses it), the tracker joins
        ' the camera window the way the program joins it.
        Dim dongle As FieldInfo = GetType(VelmeRel.PartTracking.PartTracker).GetField("mDongleFound", BindingFlags.Static Or BindingFlags.NonPublic)
        ' It is set True only around the window's creation, and the Finally puts it back.
        dongle.SetValue(Nothing, True)
        Try
            ' NewPartTrackingWindow is the main window's non-public method that creates the
            ' tracker window.
            P.OnUi(Sub() GetType(frmMain).GetMethod("NewPartTrackingWindow", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(P.Main, Nothing))
        Finally
            dongle.SetValue(Nothing, False)
        End Try
        Dim tracker As VelmeRel.PartTracking.frmPartTracker = P.OnUi(Function() Globals.Singleton.PartTrackingForm)
        Try
            Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
            ' This rectangle is the bright block StepPart drew: centre (9/16 W, 7/16 H), a quarter
            ' of the image each way.
            Dim block As New Rectangle(size.Width * 9 \ 16 - size.Width \ 8, size.Height * 7 \ 16 - size.Height \ 8, size.Width \ 4, size.Height \ 4)
            P.OnUi(Sub()
                       tracker.RetainAcquiredTargetImages = True
                       CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Assign").PerformClick()
                       ' The user fits the model outline around the bright block, and sets it as the model.
                       Dim outline As Atalasoft.Annotate.UI.AnnotationUI = Annotation("Model Outline")
                       ' The outline is set 6 pixels outside the block on every side.
                       outline.Location = New PointF(block.X - 6, block.Y - 6)
                       outline.Size = New SizeF(block.Width + 12, block.Height + 12)
                       ' The model outline's own context menu is private to the camera window, so
                       ' it is read through CameraField.
                       CameraProgram.Item(DirectCast(CameraField("ctxmnuModelOutline"), ContextMenuStrip).Items, "Set model").PerformClick()
                   End Sub)
            ' Tracking is ready once it is enabled and holds the one model.
            P.WaitFor(Function() tracker.PartTrackingEnabled AndAlso tracker.PartTracker.ModelCount = 1)
            Dim parts As Atalasoft.Annotate.UI.LayerAnnotation = P.OnUi(Function() DirectCast(CameraField("TrackedPartsLayer"), Atalasoft.Annotate.UI.LayerAnnotation))
            P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Track Parts").PerformClick())
            ' One part: its outline's four sides.
            P.WaitFor(Function() parts.Items.Count = 4)
            ' The union of the four side annotations is the found part's outline.
            Dim found As RectangleF = P.OnUi(Function() parts.Items.Select(Function(l) l.Bounds).Aggregate(AddressOf RectangleF.Union))
            ' Its centre must lie within 8 pixels of the block's centre in x and in y.
            Assert.InRange(found.X + found.Width / 2, block.X + block.Width / 2 - 8, block.X + block.Width / 2 + 8)
            Assert.InRange(found.Y + found.Height / 2, block.Y + block.Height / 2 - 8, block.Y + block.Height / 2 + 8)

            Dim folder As String = Directory.CreateDirectory(Path.Combine(P.Root, "Parts")).FullName
            P.OnNextDialog(Sub(d)
                               DirectCast(d, SaveTrackedPartsDialog).DestinationFolder = folder
                               ' With "part <Part>" the first tracked part is saved as "part
                               ' 1.png".
                               DirectCast(d, SaveTrackedPartsDialog).FilenameTemplate = "part <Part>"
                               CameraProgram.Press(d, "OK")
                           End Sub)
            P.OnUi(Sub()
                       CameraProgram.Item(P.Main.MainMenuStrip.Items, "Part Tracking").PerformClick()
                       CameraProgram.Press(tracker, "Save Tracked Parts...")
                   End Sub)
            Assert.True(File.Exists(Path.Combine(folder, "part 1.png")))
        Finally
            P.OnUi(Sub()
                       ' Tracking is turned off and the window hidden for the tests that follow in
                       ' the shared fixture.
                       tracker.PartTrackingEnabled = False
                       tracker.RetainAcquiredTargetImages = False
                       tracker.Hide()
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub C8_OpenDisplacementStartsTheSurfaceAnalysisProgramOnATemporaryFile()
        ' The program looks for SurfaceAnalysis.exe beside itself: it runs as the test program's child, in a temporary folder of its own.
        Dim temp As String = Directory.CreateDirectory(Path.Combine(P.Root, "Temp")).FullName
        Dim before As String = Environment.GetEnvironmentVariable("TMPDIR")
        ' The child inherits this variable, and Mono's Path.GetTempPath follows TMPDIR, so the
        ' child's temporary A.akx_disp goes into temp.
        Environment.SetEnvironmentVariable("TMPDIR", temp)
        Try
            ExitRun.RunChild("CameraRun.OpenInSurfaceAnalysis", ProgramRun.NewUserData(), Args:="""" & temp & """")
            ' The child writes "0" to opened.txt when it found the process; anything else is a
            ' return code or the exception text.
            Assert.Equal("0", File.ReadAllText(Path.Combine(temp, "opened.txt")))
        Finally
            ' The earlier value is put back even if the child fails.
            Environment.SetEnvironmentVariable("TMPDIR", before)
        End Try
    End Sub

End Class

''' <summary>Camera-window jobs that need a process of their own.</summary>
Public Module CameraRun

    ''' <summary>
    ''' C8: region A of a measurement of the step part is opened in the surface-analysis program. Writes 0
    ''' to opened.txt once a SurfaceAnalysis.exe started with "-t" on the temporary A.akx_disp has read (and
    ''' deleted) it; that program is then ended. Args: the folder for the part, the recipe and opened.txt.
    ''' </summary>
    Public Sub OpenInSurfaceAnalysis(Args As String())
        ' Only the homing question is answered yes; every other message box gets No.
        ProgramRun.Run(Function(caption) caption = "Homing Sequence Confirmation",
                       Sub(main)
                           Dim opened As Integer
                           ' Drive runs the first action and passes the second its exception, or
                           ' Nothing; opened.txt gets Open's return code or the exception text.
                           ProgramRun.Drive(main, Sub() opened = Open(main, Args(0)),
                                            Sub(failure) File.WriteAllText(Path.Combine(Args(0), "opened.txt"), If(failure Is Nothing, opened.ToString(), failure.ToString())))
                       End Sub)
    End Sub

    ''' <summary>
    ''' H1 on a Misumi stage: a relative move of -10 mm, then of 40 mm. Writes the absolute position shown
    ''' after the first, whether Move To Absolute is offered, the message boxes of the second and the
    ''' position then to Args(0).
    ''' </summary>
    Public Sub MisumiHeight(Args As String())
        ' The question callback captures the variable captions, not the queue it holds, so a queue
        ' assigned later receives later captions.
        Dim captions As New ConcurrentQueue(Of String)
        ProgramRun.Run(Function(caption)
                           captions.Enqueue(caption)
                           Return True
                       End Function,
                       Sub(main)
                           Dim seen As String = ""
                           ProgramRun.Drive(main,
                                            Sub()
                                                Dim until As Date = Date.Now.AddSeconds(30)
                                                ' The motion panel may be created or disabled during
                                                ' start-up; the loop waits up to 30 s for it to
                                                ' exist and be enabled.
                                                Do Until CBool(main.Invoke(Function() Globals.Singleton.MotionControl IsNot Nothing AndAlso Globals.Singleton.MotionControl.Control.Enabled)) OrElse Date.Now > until
                                                    Thread.Sleep(100)
                                                Loop
                                                Dim panel As Control = CType(main.Invoke(Function() Globals.Singleton.MotionControl.Control), Control)
                                                Dim grid As DataGridView = CType(main.Invoke(Function() CameraProgram.Find(Of DataGridView)(panel).Single()), DataGridView)
                                                ' move sets the first NumericUpDown of the panel to
                                                ' the distance and presses Move, in one UI-thread
                                                ' call.
                                                Dim move = Sub(Distance As Integer) main.Invoke(Sub()
                                                                                                    CameraProgram.Find(Of NumericUpDown)(panel).First().Value = Distance
                                                                                                    CameraProgram.Press(panel, "Move")
                                                                                                End Sub)
                                                move(-10)
                                                until = Date.Now.AddSeconds(10)
                                                ' The absolute position should read "30.00" after
                                                ' the first move; the loop waits up to 10 s for it.
                                                Do Until main.Invoke(Function() grid.Rows(0).Cells(1).Value).ToString() = "30.00" OrElse Date.Now > until
                                                    Thread.Sleep(100)
                                                Loop
                                                seen = main.Invoke(Function() grid.Rows(0).Cells(1).Value & "," & CameraProgram.Find(Of RadioButton)(panel).Single(Function(r) r.Text = "Move To Absolute").Enabled).ToString()
                                                ' A fresh queue makes the result hold only the
                                                ' captions of the second move's boxes.
                                                captions = New ConcurrentQueue(Of String)
                                                move(40)
                                                ' The position after the second move is read again,
                                                ' to show whether the stage moved.
                                                seen &= "," & String.Join("|", captions) & "," & main.Invoke(Function() grid.Rows(0).Cells(1).Value).ToString()
                                            End Sub,
                                            Sub(failure) File.WriteAllText(Args(0), If(failure Is Nothing, seen, failure.ToString())))
                       End Sub)
    End Sub

    Private Function Open(Main As frmMain, Folder As String) As Integer
        ' The child program has exactly one camera window, found on the UI thread.
        Dim camera As frmCamera = CType(Main.Invoke(Function() Main.MdiChildren.OfType(Of frmCamera)().Single()), frmCamera)
        Main.Invoke(Sub()
                        ' The recipe, the step part and the click all run in one UI-thread call,
                        ' so the acquisition starts with both already loaded.
                        camera.RecipeTool.LoadRecipe(New akx_recipe(CameraWindowTests.TwoRegionsRecipe(Folder)))
                        Main.LoadSimulatedCameraImage(CameraProgram.StepPart(Folder, DriverMgr.singleton.drv_camera().resolution), True)
                        CameraProgram.Item(camera.RecipeTool.ContextMenuStrip.Items, "Acquire").PerformClick()
                    End Sub)
        Dim until As Date = Date.Now.AddSeconds(30)
        Dim result As frmMultiROIDIsplay = Nothing
        ' The 30-second deadline set here also bounds the process search below.
        Do While result Is Nothing AndAlso Date.Now < until
            Thread.Sleep(100)
            result = CType(Main.Invoke(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().FirstOrDefault(Function(w) w.Enabled AndAlso w.Recipe IsNot Nothing)), frmMultiROIDIsplay)
        Loop
        ' "Open Displacement" is on the context menu of the result window's data grid.
        Main.Invoke(Sub() CameraProgram.Item(CameraProgram.Find(Of DataGridView)(result).Single().ContextMenuStrip.Items, "Open Displacement").PerformClick())
        ' GetTempPath ends with a separator, so the file sits directly in the temporary folder set
        ' by TMPDIR.
        Dim file As String = Path.GetTempPath() & "A.akx_disp"
        Do While Date.Now < until
            Thread.Sleep(100)
            ' Each numeric folder in /proc is a running process; its cmdline file holds the
            ' arguments separated by NUL characters.
            For Each process As String In Directory.GetDirectories("/proc").Where(Function(d) IsNumeric(Path.GetFileName(d)))
                Dim command As String = ""
                Try
                    ' A process can end between listing and reading, so an IOException leaves
                    ' command empty and the process is skipped.
                    command = IO.File.ReadAllText(process & "/cmdline")
                Catch ex As IOException
                End Try
                ' The program must have been started with "-t" and this exact file, and the file
                ' must already be gone, showing it was read and deleted.
                If command.Contains("SurfaceAnalysis.exe" & ChrW(0) & "-t" & ChrW(0) & file) AndAlso Not IO.File.Exists(file) Then
                    ' The program found is ended so it does not outlive the test.
                    Diagnostics.Process.GetProcessById(CInt(Path.GetFileName(process))).Kill()
                    Return 0
                End If
            Next
        Loop
        ' 2 means no such process was seen before the deadline.
        Return 2
    End Function

End Module
