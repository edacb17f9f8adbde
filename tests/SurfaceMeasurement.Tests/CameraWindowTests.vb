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
''' The camera station started once for the camera-window tests (issue 6): questions are answered
''' from Answers (No when absent), and the next modal dialog by the action given to OnNextDialog.
''' The camera shows a part of known heights (StepPart).
''' </summary>
Public Class CameraProgram
    Public ReadOnly Root As String = ProgramRun.NewUserData()
    Public ReadOnly Answers As New ConcurrentDictionary(Of String, Boolean)
    Public Main As frmMain
    Public Camera As frmCamera
    Public ReadOnly Part As String
    Private mDialog As Action(Of Form)

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Answers("Homing Sequence Confirmation") = True
        Dim started As New ManualResetEventSlim()
        Dim ui As New Thread(Sub() ProgramRun.Run(Function(caption) Answers.GetOrAdd(caption, False),
                                                  Sub(m)
                                                      Main = m
                                                      Camera = m.MdiChildren.OfType(Of frmCamera)().Single()
                                                      Dim dialogs As New Windows.Forms.Timer With {.Interval = 100}
                                                      AddHandler dialogs.Tick, AddressOf AnswerDialog
                                                      dialogs.Start()
                                                      started.Set()
                                                  End Sub))
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        started.Wait(TimeSpan.FromMinutes(2))
        Part = StepPart(Root, OnUi(Function() DriverMgr.singleton.drv_camera().resolution))
        OnUi(Sub() Main.LoadSimulatedCameraImage(Part, True))
    End Sub

    ''' <summary>
    ''' A part whose upper half is 0 and lower half 10 µm high, a bright 1/4 x 1/4 block in its
    ''' middle, seen through four phase-shifted frames of a 9.5 mil (241.3 µm) fringe.
    ''' </summary>
    Public Shared Function StepPart(Folder As String, Size As Size) As String
        Dim heights(Size.Height - 1, Size.Width - 1) As Single
        Dim part As New akx_disp() With {.FringeValue = New Single_w_length(241.3F, units.length.micron)}
        For k As Integer = 0 To 3
            Dim frame As New Bitmap(Size.Width, Size.Height)
            For y As Integer = 0 To Size.Height - 1
                For x As Integer = 0 To Size.Width - 1
                    heights(y, x) = If(y < Size.Height \ 2, 0, 10)
                    Dim block As Boolean = Math.Abs(x - Size.Width \ 2) < Size.Width \ 8 AndAlso Math.Abs(y - Size.Height \ 2) < Size.Height \ 8
                    Dim v As Integer = CInt(If(block, 160, 90) + 60 * Math.Cos(2 * Math.PI * heights(y, x) / 241.3 + k * Math.PI / 2))
                    frame.SetPixel(x, y, Color.FromArgb(v, v, v))
                Next
            Next
            part.intensity.Add(New Intensity16(frame))
        Next
        part.disp = New Displacement(heights, units.length.micron)
        Dim file As String = Path.Combine(Folder, "step.akx_disp")
        part.save(file)
        Return file
    End Function

    Public Function OnUi(Of T)(F As Func(Of T)) As T
        Return CType(Main.Invoke(F), T)
    End Function

    Public Sub OnUi(A As Action)
        Main.Invoke(A)
    End Sub

    ''' <summary>Answer answers the next modal dialog that opens (on the program's UI thread).</summary>
    Public Sub OnNextDialog(Answer As Action(Of Form))
        mDialog = Answer
    End Sub

    Private Sub AnswerDialog(sender As Object, e As EventArgs)
        Dim answer As Action(Of Form) = mDialog
        If answer Is Nothing Then Return
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f.GetType().Name <> "MessageBoxForm")
        If dialog Is Nothing Then Return
        mDialog = Nothing
        answer(dialog)
    End Sub

    ''' <summary>Waits (off the UI thread) until Done holds on the UI thread.</summary>
    Public Sub WaitFor(Done As Func(Of Boolean), Optional Seconds As Integer = 30)
        Dim until As Date = Date.Now.AddSeconds(Seconds)
        Do Until OnUi(Done)
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The controls of type T under Root (Root included).</summary>
    Public Shared Function Find(Of T As Control)(Root As Control) As List(Of T)
        Dim found As New List(Of T)
        If TypeOf Root Is T Then found.Add(DirectCast(Root, T))
        For Each child As Control In Root.Controls
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    ''' <summary>The item of Items (or of their drop-downs) whose text starts with Text.</summary>
    Public Shared Function Item(Items As ToolStripItemCollection, Text As String) As ToolStripItem
        For Each i As ToolStripItem In Items
            If i.Text.StartsWith(Text) Then Return i
            Dim menu As ToolStripDropDownItem = TryCast(i, ToolStripDropDownItem)
            If menu IsNot Nothing AndAlso menu.HasDropDownItems Then
                Dim inner As ToolStripItem = Item(menu.DropDownItems, Text)
                If inner IsNot Nothing Then Return inner
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The camera window's status-bar item whose text starts with Text.</summary>
    Public Function Status(Text As String) As ToolStripItem
        Return Item(Find(Of StatusStrip)(Camera).First().Items, Text)
    End Function

    ''' <summary>Clicks the button of Dialog whose text is Text.</summary>
    Public Shared Sub Press(Dialog As Control, Text As String)
        Find(Of Button)(Dialog).First(Function(b) b.Text.Replace("&", "") = Text).PerformClick()
    End Sub

    ''' <summary>Raises a protected event-raising method (OnMouseDown, OnKeyUp ...) of Target, as a user's input does.</summary>
    Public Shared Sub Raise(Target As Control, Method As String, e As EventArgs)
        GetType(Control).GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, {e})
    End Sub

    ''' <summary>The result windows the program shows.</summary>
    Public Function Results() As List(Of frmMultiROIDIsplay)
        Return OnUi(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().ToList())
    End Function

    ''' <summary>Runs Start on the UI thread and returns the result window it opens, once analysed.</summary>
    Public Function Measure(Start As Action) As frmMultiROIDIsplay
        Dim before As List(Of frmMultiROIDIsplay) = Results()
        OnUi(Start)
        WaitFor(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().Any(Function(w) Not before.Contains(w) AndAlso w.Enabled AndAlso w.Recipe IsNot Nothing))
        Return Results().First(Function(w) Not before.Contains(w))
    End Function

    ''' <summary>A region's gauge value in microns.</summary>
    Public Shared Function Gauge(Recipe As AnalysisRecipe, Region As String, Name As String) As Single
        Return Recipe.Descendants.OfType(Of ROI)().Single(Function(r) r.Name = Region).CalculatedGauges.Single(Function(g) g.GaugeDef.Name = Name).Value.val_as(units.length.micron)
    End Function
End Class

''' <summary>The camera window's jobs (issue 6) on the camera station: each through the window's own menus, labels and dialogs.</summary>
Public Class CameraWindowTests
    Implements IClassFixture(Of CameraProgram)

    Private ReadOnly P As CameraProgram

    Public Sub New(Program As CameraProgram)
        P = Program
    End Sub

    ''' <summary>Two regions over the part: A on its flat upper half, B across the step (rectangles are fractions of the image).</summary>
    Private Function TwoRegions() As String
        Dim file As String = Path.Combine(P.Root, "two.akx_recipe")
        IO.File.WriteAllText(file, "<AkxRecipe Name=""Two regions""><OnDemand><AnalysisRecipe DataUnit=""micron"">" &
            "<ROI Name=""A""><Rectangle Type=""VelmeRel.Algorithms.NormalizedRectangleWithShape"" Shape=""Rectangle"" X=""0.1"" Y=""0.1"" Width=""0.8"" Height=""0.3"" />" &
            "<Gauge Kind=""Coplanarity"" Name=""Coplanarity"" Unit=""micron"" Precision=""2"" /></ROI>" &
            "<ROI Name=""B""><Rectangle Type=""VelmeRel.Algorithms.NormalizedRectangleWithShape"" Shape=""Rectangle"" X=""0.1"" Y=""0.3"" Width=""0.8"" Height=""0.6"" />" &
            "<Gauge Kind=""Coplanarity"" Name=""Coplanarity"" Unit=""micron"" Precision=""2"" /></ROI></AnalysisRecipe></OnDemand></AkxRecipe>")
        P.OnUi(Sub() P.Camera.RecipeTool.LoadRecipe(New akx_recipe(file)))
        Return file
    End Function

    <Fact>
    Public Sub C2_AcquireShowsEachRegionsGaugesAndSavesTheirFiles()
        TwoRegions()
        Dim folder As String = Path.Combine(P.Root, "Results")
        P.OnUi(Sub()
                   With UserConfiguration.Singleton
                       .OnDemandAutosaveEnabled = True
                       .OnDemandAutosaveFiletype = frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.DeltaData
                       .RecentOnDemandAutosaveOutputPathTemplate.Insert(0, folder)
                       .RecentOnDemandAutosaveFilenameTemplate.Insert(0, "<RoiName>")
                   End With
               End Sub)
        Try
            ' The measurement's grab (DAQ_RESULT) brings back a live view that was stopped.
            P.OnUi(Sub() DriverMgr.singleton.drv_camera().halt())
            Dim result As frmMultiROIDIsplay = P.Measure(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Acquire").PerformClick())
            Assert.Equal(0.0F, CameraProgram.Gauge(result.Recipe, "A", "Coplanarity"), 2)
            Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "B", "Coplanarity"), 2)
            P.WaitFor(Function() File.Exists(Path.Combine(folder, "B.akx_disp")) AndAlso result.FilesToSave = 0)
            Assert.Equal(10.0F, New akx_disp(Path.Combine(folder, "B.akx_disp")).disp.valid_values().Max(), 2)
            Assert.True(P.OnUi(Function() DriverMgr.singleton.drv_camera().GrabbingContinuously))
        Finally
            P.OnUi(Sub() UserConfiguration.Singleton.OnDemandAutosaveEnabled = False)
        End Try
    End Sub

    ''' <summary>The grating menu of the camera window's status bar.</summary>
    Private Function GratingMenu(Text As String) As ToolStripItem
        Return CameraProgram.Item(DirectCast(P.Status("Grating"), ToolStripSplitButton).DropDownItems, Text)
    End Function

    ''' <summary>The menu of the camera's viewer outside the standard mode (its one region).</summary>
    Private Function RegionMenu(Text As String) As ToolStripItem
        Return CameraProgram.Item(CameraProgram.Find(Of VelmeRel.AtalasoftSupport.AnnotateViewer2)(P.Camera).Single().ContextMenuStrip.Items, Text)
    End Function

    <Fact>
    Public Sub C4_DaqFringeHeightCalibrationFindsTheFringeHeightOfTheOpticsAndSavesIt()
        P.Answers("Change DAQ Fringe Height") = True
        Dim serial As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        P.OnUi(Sub() GratingMenu("Calibrate DAQ Fringe Height").PerformClick())
        Try
            P.OnUi(Sub() RegionMenu("Acquire").PerformClick())
            P.WaitFor(Function() Math.Abs(GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeHeight.val_as(units.length.mil) - 9.5) < 0.2, 60)
            Assert.Equal(9.5, ConfigMgr.singleton.Grating.FringeHeight.val_as(units.length.mil), 0)
            Assert.True(P.OnUi(Function() CameraProgram.Item(P.Main.MainMenuStrip.Items, "&File").Enabled AndAlso P.Status("Grating").Enabled))
        Finally
            P.OnUi(Sub() GratingMenu("Calibrate DAQ Fringe Height").PerformClick())
        End Try
        Assert.Equal(frmCamera.ModeValue.Standard, P.OnUi(Function() P.Camera.Mode))
    End Sub

    <Fact>
    Public Sub C3_SaveFullFieldImageWritesThePictureWithItsRegionsWhereTheUserSaysAndRemembersTheFolder()
        TwoRegions()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(P.Root, "Pictures")).FullName
        Dim file As String = Path.Combine(folder, "field.png")
        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                           CameraProgram.Press(d, "Save")
                       End Sub)
        P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Save Full Field Image").PerformClick())
        Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
        Using picture As New Bitmap(file)
            Assert.Equal(size, picture.Size)
            ' Region A's left side (at a tenth of the width) is drawn in colour over the grey picture.
            Dim x As Integer = CInt(size.Width * 0.1), y As Integer = CInt(size.Height * 0.25)
            Assert.Contains(Enumerable.Range(x - 1, 3).Select(Function(i) picture.GetPixel(i, y)), Function(c) c.R <> c.B)
        End Using
        Assert.Equal(folder, P.OnUi(Function() UserConfiguration.Singleton.SaveImagePath))
    End Sub

    <Fact>
    Public Sub C4_GratingButtonChoosesAGratingAndSavesItAsTheCurrentOne()
        Dim current As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        Dim other As String = If(current = "G-100", "G-200", "G-100")
        P.OnUi(Sub() If GratingCollection.Singleton.IndexWithSerialNumber(other) < 0 Then GratingCollection.Singleton.Add(New Grating With {.SerialNumber = other}))
        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of ListView)(d).Single().Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = other).Selected = True
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Grating").PerformClick())
        Assert.Equal(other, P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber))
        Assert.Equal(other, P.OnUi(Function() UserConfiguration.Singleton.Grating))
    End Sub

    <Fact>
    Public Sub C4_FringeValueCalibrationOnABlockOfKnownStepOffersTheCalibratedValue()
        P.Answers("Confirm Calibration Results") = True
        Dim serial As String = P.OnUi(Function() ConfigMgr.singleton.Grating.SerialNumber)
        Dim before As Single = P.OnUi(Function() ConfigMgr.singleton.Grating.FringeValue.val_as(units.length.mil))
        ' The block's step is 20 µm; the part's is 10 µm: the fringe value doubles.
        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of NumericUpDown)(d).Single().Value = 0.787D
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() GratingMenu("Calibrate Fringe Value").PerformClick())
        Try
            P.Measure(Sub() RegionMenu("Acquire").PerformClick())
            P.WaitFor(Function() GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeValue.val_as(units.length.mil) <> before)
            Assert.Equal(2 * before, GratingCollection.Singleton.ItemWithSerialNumber(serial).FringeValue.val_as(units.length.mil), 1)
        Finally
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
        P.OnUi(Sub() P.Camera.RecipeTool.AnnotationRegions().First(Function(r) r.Name = "A").Selected = True)
        Assert.StartsWith("PAT: 0.0", P.OnUi(Function() P.Status("PAT").Text))
        P.OnNextDialog(Sub(d)
                           DirectCast(d, IfrmPhaseAmplitude).Threshold = 100
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("PAT").PerformClick())
        Dim a As ROI = P.OnUi(Function() P.Camera.Recipe.OnDemand.RoiFromFullNameWithinRecipe("A"))
        Assert.Equal(100 / 2047.5F, a.LocalPhaseFilters.OfType(Of Filters.PhaseAmplitudeThresholdFilter)().Single().Threshold, 4)
        P.OnNextDialog(Sub(d)
                           DirectCast(d, frmOrientationDialog).Orientation.MeasuredSide = XYOrientation.MeasuredSide_t.Bottom
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Orientation").PerformClick())
        Assert.Equal(XYOrientation.MeasuredSide_t.Bottom, a.MeasuredSide)
        Assert.Contains("Measured Side: Bottom", P.OnUi(Function() P.Status("Orientation").Text))

        P.OnUi(Sub() P.Camera.RecipeTool.AnnotationRegions().ForEach(Sub(r) r.Selected = False))
        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of CheckBox)(d).Single().Checked = True
                           Dim boxes As List(Of NumericUpDown) = CameraProgram.Find(Of NumericUpDown)(d)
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
        Assert.Equal("Zoom: 50%", P.OnUi(Function() P.Status("Zoom").Text))
    End Sub

    <Fact>
    Public Sub C6_ArrowKeysAndTheRoiLabelMoveAndSizeTheSelectedRegionAndTheCameraGetsTheNewLayout()
        TwoRegions()
        Dim viewer As Control = P.OnUi(Function() CameraProgram.Find(Of VelmeRel.AtalasoftSupport.AnnotateViewer2)(P.Camera).Single())
        Dim region As Atalasoft.Annotate.UI.AnnotationUI = P.OnUi(Function() P.Camera.RecipeTool.AnnotationRegions().First(Function(r) r.Name = "A"))
        P.OnUi(Sub() region.Selected = True)
        Dim x As Single = region.Location.X
        P.OnUi(Sub()
                   GetType(frmCamera).GetMethod("ProcessDialogKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(P.Camera, {Keys.Right})
                   CameraProgram.Raise(viewer, "OnKeyUp", New KeyEventArgs(Keys.Right))
               End Sub)
        Assert.Equal(x + 1, region.Location.X)
        Assert.StartsWith("Location: " & CInt(x + 1) & ",", P.OnUi(Function() P.Status("Location").Text))
        Dim camera As NormalizedRectangleWithShape = P.OnUi(Function() DriverMgr.singleton.drv_camera().RegionOfInterest.Cast(Of NormalizedRectangleWithShape)().First(Function(r) r.Name = "A"))
        Assert.Equal(CInt(x + 1), camera.AbsoluteRectangle(P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)).X)
        Assert.EndsWith("*", P.OnUi(Function() P.Camera.Text))

        P.OnNextDialog(Sub(d)
                           CameraProgram.Find(Of NumericUpDown)(d)(2).Value = 40
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub() P.Status("Location").PerformClick())
        Assert.Equal(40.0F, region.Size.Width)
    End Sub

    <Fact>
    Public Sub C9_AccuracyCheckMeasuresTheStepBetweenItsTwoPlanes()
        Dim check As ToolStripMenuItem = P.OnUi(Function() DirectCast(CameraProgram.Item(P.Main.MainMenuStrip.Items, "Accuracy Check"), ToolStripMenuItem))
        P.OnUi(Sub() check.PerformClick())
        Try
            P.OnUi(Sub() RegionMenu("Square ROI Bounds").PerformClick())
            Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
            Assert.EndsWith("Size: " & size.Height \ 2 & " x " & size.Height \ 2, P.OnUi(Function() P.Status("Location").Text))
            Dim result As frmMultiROIDIsplay = P.Measure(Sub() RegionMenu("Acquire").PerformClick())
            Assert.EndsWith("(Accuracy Check)", result.Text)
            Assert.Equal(10.0F, CameraProgram.Gauge(result.Recipe, "ROI", "Measured Offset"), 1)
        Finally
            P.OnUi(Sub() check.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub C10_OpenThermalProfilerOpensTheProfilerWindow()
        P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Open Thermal Profiler").PerformClick())
        P.WaitFor(Function() Application.OpenForms.OfType(Of frmThermalProfiler)().Any(Function(f) f.Visible))
    End Sub

    <Fact>
    Public Sub CC1_CameraControlSetsTheExposureWithinItsRangeSavesItAndIsDisabledWhileTheEngineIsBusy()
        P.OnUi(Sub() P.Status("Camera Exposure").PerformClick())
        Dim control As frmCameraControl = P.OnUi(Function() Globals.Singleton.CameraControlWindow)
        Assert.True(P.OnUi(Function() control.Visible))
        Dim box As NumericUpDown = P.OnUi(Function() CameraProgram.Find(Of NumericUpDown)(control).First())
        P.OnUi(Sub()
                   box.Text = "150"
                   CameraProgram.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
               End Sub)
        Assert.Equal(100.0F, P.OnUi(Function() CSng(DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val)))
        Assert.Equal(100.0F, P.OnUi(Function() UserConfiguration.Singleton.Iris))
        P.OnUi(Sub() control.DualExposureEnabled = True)
        Assert.Equal(25.0F, P.OnUi(Function() CSng(DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val)))
        P.OnUi(Sub() control.DualExposureEnabled = False)

        Assert.False(P.OnUi(Function()
                                P.Camera.Acquire(frmCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                                Return control.Enabled
                            End Function))
        P.WaitFor(Function() control.Enabled)
    End Sub

    <Fact>
    Public Sub H1_HeightWindowJogsAtTheChosenSpeedResetsAndMovesTheStage()
        Dim motion As MotionControl = P.OnUi(Function() Globals.Singleton.MotionControl)
        Dim stage As Drivers.IMotionDriver = DriverMgr.singleton.drv_part_motion()
        Dim jog As Button = P.OnUi(Function() CameraProgram.Find(Of Button)(motion.Control).Single(Function(b) b.Text = "Jog Up"))
        Dim start As Single = stage.rel_pos().val_as(units.length.mil)
        P.OnUi(Sub() CameraProgram.Raise(jog, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        Thread.Sleep(1000)
        P.OnUi(Sub() CameraProgram.Raise(jog, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        ' Medium is 30 mil/s.
        Assert.InRange(stage.rel_pos().val_as(units.length.mil) - start, 20.0F, 45.0F)
        P.OnUi(Sub() CameraProgram.Press(motion.Control, "Reset Rel Pos To Zero"))
        P.OnUi(Sub()
                   CameraProgram.Find(Of NumericUpDown)(motion.Control).First().Value = 100
                   CameraProgram.Press(motion.Control, "Move")
               End Sub)
        P.WaitFor(Function() Math.Abs(stage.rel_pos().val_as(units.length.mil) - 100) < 0.01)
        Dim grid As DataGridView = P.OnUi(Function() CameraProgram.Find(Of DataGridView)(motion.Control).Single())
        P.WaitFor(Function() CStr(grid.Rows(1).Cells(1).Value) = "100")

        stage.home_async()
        P.WaitFor(Function() stage.home_finished)
        P.OnUi(Sub()
                   motion.CheckIfHomed()
                   motion.MeasurementPosition = New Single_w_length(250, units.length.mil)
                   CameraProgram.Find(Of RadioButton)(motion.Control).Single(Function(r) r.Text.StartsWith("Move To Req")).Checked = True
                   CameraProgram.Press(motion.Control, "Move")
               End Sub)
        P.WaitFor(Function() Math.Abs(stage.abs_pos().val_as(units.length.mil) - 250) < 0.01 AndAlso CStr(grid.Rows(0).Cells(1).Value) = "250")
    End Sub

    ''' <summary>The annotation named Name on the camera's viewer.</summary>
    Private Function Annotation(Name As String) As Atalasoft.Annotate.UI.AnnotationUI
        Return P.Camera.ZoomTool.Viewer.Annotations.Layers.Cast(Of Atalasoft.Annotate.UI.LayerAnnotation)().SelectMany(Function(l) l.Items).First(Function(a) a.Name = Name)
    End Function

    Private Function CameraField(Name As String) As Object
        Return GetType(frmCamera).GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(P.Camera)
    End Function

    <Fact>
    Public Sub C7_PartTrackingTakesTheOutlinedModelTracksThePartAndSavesIt()
        TwoRegions()
        ' From behind the part-tracking licence check (the stand-in refuses it), the tracker joins
        ' the camera window the way the program joins it.
        Dim dongle As FieldInfo = GetType(VelmeRel.PartTracking.PartTracker).GetField("mDongleFound", BindingFlags.Static Or BindingFlags.NonPublic)
        dongle.SetValue(Nothing, True)
        Try
            P.OnUi(Sub() GetType(frmMain).GetMethod("NewPartTrackingWindow", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(P.Main, Nothing))
        Finally
            dongle.SetValue(Nothing, False)
        End Try
        Dim tracker As VelmeRel.PartTracking.frmPartTracker = P.OnUi(Function() Globals.Singleton.PartTrackingForm)
        Dim size As Size = P.OnUi(Function() DriverMgr.singleton.drv_camera().resolution)
        Dim block As New Rectangle(size.Width * 3 \ 8, size.Height * 3 \ 8, size.Width \ 4, size.Height \ 4)
        P.OnUi(Sub()
                   tracker.RetainAcquiredTargetImages = True
                   CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Assign").PerformClick()
                   ' The user fits the model outline around the bright block, and sets it as the model.
                   Dim outline As Atalasoft.Annotate.UI.AnnotationUI = Annotation("Model Outline")
                   outline.Location = New PointF(block.X - 6, block.Y - 6)
                   outline.Size = New SizeF(block.Width + 12, block.Height + 12)
                   CameraProgram.Item(DirectCast(CameraField("ctxmnuModelOutline"), ContextMenuStrip).Items, "Set model").PerformClick()
               End Sub)
        P.WaitFor(Function() tracker.PartTrackingEnabled AndAlso tracker.PartTracker.ModelCount = 1)
        Dim parts As Atalasoft.Annotate.UI.LayerAnnotation = P.OnUi(Function() DirectCast(CameraField("TrackedPartsLayer"), Atalasoft.Annotate.UI.LayerAnnotation))
        P.OnUi(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Track Parts").PerformClick())
        ' One part: its outline's four sides.
        P.WaitFor(Function() parts.Items.Count = 4)
        Dim found As RectangleF = P.OnUi(Function() parts.Items.Select(Function(l) l.Bounds).Aggregate(AddressOf RectangleF.Union))
        Assert.InRange(found.X + found.Width / 2, block.X + block.Width / 2 - 3, block.X + block.Width / 2 + 3)
        Assert.InRange(found.Y + found.Height / 2, block.Y + block.Height / 2 - 3, block.Y + block.Height / 2 + 3)

        Dim folder As String = Directory.CreateDirectory(Path.Combine(P.Root, "Parts")).FullName
        P.OnNextDialog(Sub(d)
                           DirectCast(d, SaveTrackedPartsDialog).DestinationFolder = folder
                           CameraProgram.Press(d, "OK")
                       End Sub)
        P.OnUi(Sub()
                   CameraProgram.Item(P.Main.MainMenuStrip.Items, "Part Tracking").PerformClick()
                   CameraProgram.Press(tracker, "Save Tracked Parts...")
               End Sub)
        Assert.Single(Directory.GetFiles(folder, "*_1.png"))
    End Sub

    ''' <summary>The surface-analysis program this test process started (Nothing when none runs).</summary>
    Private Shared Function SurfaceAnalysis() As Process
        For Each proc As String In Directory.GetDirectories("/proc")
            Try
                If File.ReadAllText(proc & "/cmdline").Contains("SurfaceAnalysis.exe") AndAlso File.ReadAllText(proc & "/stat").Split(" "c)(3) = Process.GetCurrentProcess().Id.ToString() Then Return Process.GetProcessById(CInt(Path.GetFileName(proc)))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            End Try
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub C8_OpenDisplacementStartsTheSurfaceAnalysisProgramOnTheRegionsData()
        TwoRegions()
        Dim result As frmMultiROIDIsplay = P.Measure(Sub() CameraProgram.Item(P.Camera.RecipeTool.ContextMenuStrip.Items, "Acquire").PerformClick())
        Dim temporary As String = Path.Combine(Path.GetTempPath(), "A.akx_disp")
        P.OnUi(Sub() CameraProgram.Item(CameraProgram.Find(Of DataGridView)(result).Single().ContextMenuStrip.Items, "Open Displacement").PerformClick())
        Dim analysis As Process = Nothing
        P.WaitFor(Function()
                      analysis = SurfaceAnalysis()
                      Return analysis IsNot Nothing
                  End Function)
        Try
            ' The program reads the temporary file (-t), deletes it and shows what it holds.
            P.WaitFor(Function() Not File.Exists(temporary))
            Thread.Sleep(500)
            Assert.False(analysis.HasExited)
        Finally
            analysis.Kill()
        End Try
    End Sub

End Class
