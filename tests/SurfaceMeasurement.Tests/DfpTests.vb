Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports Velmerel.StudioControls

''' <summary>
''' The DFP station (EQUIPMENT_DFP, an acA2500-60um camera on a data file of a 20 µm bump, the projector's rotary mount on COM5)
''' started once in an application domain of its own, since the engine serves one station a domain.
''' Its tests run after the others: the user data folder and the engine settings are named by the
''' environment, and the calibration folder is the machine's.
''' </summary>
Public Class DfpStation
    Implements IDisposable

    ''' <summary>
    ''' A machine-wide folder under common application data. The constructor and Dispose both delete
    ''' it, so the station starts with no saved calibration. The D6 tests read and write the
    ''' calibration files inside it.
    ''' </summary>
    Public Shared ReadOnly CalibrationFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement"
    ''' <summary>
    ''' The user data folder that holds Engine.xml, the user configuration and the part's data file.
    ''' It is also the folder that XDG_CONFIG_HOME names.
    ''' </summary>
    Public ReadOnly Root As String = ProgramRun.NewUserData()
    ''' <summary>
    ''' A proxy to the DfpRun object created in the station's domain, so calls through it execute in
    ''' that domain.
    ''' </summary>
    Private ReadOnly mRunner As DfpRun

    ''' <summary>
    ''' The order matters: the settings files and the part's data file are written, and both
    ''' environment variables are set, before the domain is created and Start launches the program
    ''' that reads them.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(CalibrationFolder) Then Directory.Delete(CalibrationFolder, True)
        Dim engine As String = Path.Combine(Root, "Engine.xml")
        ' The simulated camera plays part.akx_disp at 120 x 90 pixels without noise. The rotary
        ' stage's serial 4242 is the one the user configuration below names for the projector
        ' position controller.
        File.WriteAllText(engine, "<Engine><Equipment>EQUIPMENT_DFP</Equipment><Camera Datafile=""part.akx_disp"" Width=""120"" Height=""90"" Noise=""0"" Model=""acA2500-60um""/>" &
                                  "<Device Type=""MimeliaRotaryStage"" Port=""COM5"" Serial=""4242""/></Engine>")
        ' The absolute angle of 40 written here is the starting angle that M20 asserts.
        File.WriteAllText(ProgramRun.UserFolder(Root) & "\UserConfiguration.xml", "<property_sets><property_set name=""UserConfiguration""><LensControllerConfigurationFile/>" &
                          "<DfpProjectorPositionController>4242</DfpProjectorPositionController><DfpProjectorPositionAbsoluteAngle>40</DfpProjectorPositionAbsoluteAngle></property_set></property_sets>")
        Dim heights As New Displacement(120, 90, VelmeRel.Utility.units.length.micron())
        For r As Integer = 0 To 89
            For c As Integer = 0 To 119
                ' A Gaussian bump peaking at 20 µm at column 60, row 45. At 10 pixels from the
                ' centre it is 20·exp(-100/200) ≈ 12.1 µm, and at 20 pixels it is 20·exp(-2) ≈ 2.7
                ' µm. D2 expects its single gauge between 5 and 25 µm.
                heights(r, c) = CSng(20 * Math.Exp(-((c - 60) ^ 2 + (r - 45) ^ 2) / 200.0))
            Next
        Next
        Dim part As New akx_disp(heights)
        ' Four fringe images with a period of 16 pixels along the columns, the phase advancing by
        ' π/2 each time (k = 0..3).
        For k As Integer = 0 To 3
            ' 120 · 90 = 10800 pixels in row-major order, so i Mod 120 is the column.
            Dim pixels(120 * 90 - 1) As UShort
            For i As Integer = 0 To pixels.Length - 1
                ' The values span 2000 ± 1200, that is 800 to 3200, which fits the 12 valid bits
                ' (at most 4095) declared below.
                pixels(i) = CUShort(2000 + 1200 * Math.Cos(2 * Math.PI * (i Mod 120) / 16 + k * Math.PI / 2))
            Next
            part.intensity.Add(New Intensity16(pixels, 120, 90, False) With {.ValidBits = 12})
        Next
        ' Saved into Root under the file name that the camera's Datafile attribute gives.
        part.save(Path.Combine(Root, "part.akx_disp"))
        ' Environment variables belong to the process, so the station's domain sees these values
        ' as well.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Environment.SetEnvironmentVariable(StationSettings.EnvironmentVariable, engine)
        ' The new domain reuses this domain's setup information, so it loads the same assemblies
        ' and configuration.
        Dim domain As AppDomain = AppDomain.CreateDomain("DFP station", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' DfpRun derives from MarshalByRefObject, so it is constructed inside the new domain and
        ' only a proxy comes back.
        mRunner = CType(domain.CreateInstanceAndUnwrap(GetType(DfpRun).Assembly.FullName, GetType(DfpRun).FullName), DfpRun)
        ' Blocks until the camera window is visible, or for at most two minutes.
        mRunner.Start()
    End Sub

    ''' <summary>Runs Body (a shared method of the tests) in the station's domain.</summary>
    Public Sub Run(Body As Action)
        ' A delegate to a shared method has no target object. It can therefore cross into the
        ' station's domain, and there it sees that domain's shared fields, such as DfpRun.Main.
        mRunner.Run(Body)
    End Sub

    ''' <summary>
    ''' xunit disposes the collection fixture once, after the last test of the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable(StationSettings.EnvironmentVariable, Nothing)
        If Directory.Exists(CalibrationFolder) Then Directory.Delete(CalibrationFolder, True)
    End Sub
End Class

''' <summary>The program of the DFP station in the station's domain, run as My.Application runs it, every message box answered OK.</summary>
Public Class DfpRun
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Set once by the UI thread's timer when the camera window first shows; Nothing until then.
    ''' Every OnUi, Press and Measure call marshals through this form.
    ''' </summary>
    Public Shared Main As frmMain

    ''' <summary>The runner lives as long as the tests (no remoting lease).</summary>
    Public Overrides Function InitializeLifetimeService() As Object
        ' A null lease never expires, so the proxy held by DfpStation stays usable however long
        ' the tests take between calls.
        Return Nothing
    End Function

    Public Sub Start()
        Dim started As New ManualResetEventSlim()
        Dim ui As New Thread(
            Sub()
                ' Created on the UI thread, so the form's handle and its message loop belong to
                ' that thread.
                Dim m As New frmMain()
                ' A Windows Forms timer ticks on the UI thread every 100 ms for as long as the
                ' loop runs.
                Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        ' Setting DialogResult on a modal form closes it with that result. ToList
                        ' takes a snapshot because closing a box changes OpenForms during the
                        ' loop.
                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                            box.DialogResult = DialogResult.OK
                        Next
                        ' Checked on each tick, but the Main Is Nothing test makes Main be set and
                        ' the event signalled only once. The timer keeps answering message boxes
                        ' afterwards.
                        If Main Is Nothing AndAlso m.MdiChildren.OfType(Of frmDFPCamera)().Any(Function(c) c.Visible) Then
                            Main = m
                            started.Set()
                        End If
                    End Sub
                timer.Start()
                ' Runs the message loop on this thread until the main form closes.
                Application.Run(m)
            End Sub)
        ' As a background thread it does not keep the test process alive once the tests finish.
        ui.IsBackground = True
        ' Windows Forms needs a single-threaded apartment for its windows and dialogs.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Start returns either way. After two minutes without the camera window, Main is still
        ' Nothing.
        started.Wait(TimeSpan.FromMinutes(2))
    End Sub

    Public Sub Run(Body As Action)
        Try
            Body()
        Catch ex As Exception
            ' The new exception carries the original's type, message and stack trace as text only,
            ' so whatever the original type, the failure reaches the test's domain.
            Throw New Exception(ex.ToString())
        End Try
    End Sub

    Public Shared Function OnUi(Of T)(F As Func(Of T)) As T
        ' Control.Invoke runs F on the UI thread, waits for it, and returns its result as Object.
        ' An exception thrown in F is rethrown to the caller, which D3 and M20 rely on.
        Return CType(Main.Invoke(F), T)
    End Function

    Public Shared Sub OnUi(A As Action)
        Main.Invoke(A)
    End Sub

    ''' <summary>Waits (up to Seconds) until Condition, checked on the UI thread, holds.</summary>
    Public Shared Sub WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 60)
        ' The deadline comes from the local clock, Seconds after the first check.
        Dim until As DateTime = DateTime.Now.AddSeconds(Seconds)
        ' The condition runs on the UI thread, so it may read controls directly. It is re-checked
        ' every 100 ms.
        Do Until OnUi(Condition)
            ' On timeout, the message lists each visible form as "title: control texts", joined by
            ' " | ", to show which window the program stopped at.
            If DateTime.Now > until Then Throw New TimeoutException("Waited in vain; the windows show " & OnUi(Function() String.Join(" | ", Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).Select(Function(f) f.Text & ": " & String.Join(", ", Controls(f).Where(Function(c) c.Visible AndAlso TypeOf c IsNot Form).Select(Function(c) c.Text).Where(Function(t) t <> ""))))))
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared ReadOnly Property Camera As frmDFPCamera
        Get
            ' Single throws when the main window has no camera child, or more than one.
            Return OnUi(Function() Main.MdiChildren.OfType(Of frmDFPCamera)().Single())
        End Get
    End Property

    Public Shared ReadOnly Property Trigger As SimulatedCameraTrigger
        Get
            ' The cast fails unless the engine's trigger driver is the simulated one.
            Return CType(DriverMgr.singleton.drv_camera_trigger(), SimulatedCameraTrigger)
        End Get
    End Property

    ''' <summary>The first item of the camera window's status strip or viewer menus whose text starts with Text.</summary>
    Public Shared Function Item(Text As String) As ToolStripItem
        Return OnUi(Function()
                        ' The ToolStrips among the camera window's controls, followed by the
                        ' context menu of every control. Most context menus are Nothing, and the
                        ' next line drops them.
                        Dim strips As IEnumerable(Of ToolStrip) = Controls(Camera).OfType(Of ToolStrip)().Concat(Controls(Camera).Select(Function(c) CType(c.ContextMenuStrip, ToolStrip)))
                        ' Prefix matching lets "PAT:" find "PAT: 100.0". The strips are searched
                        ' before the menus, and First throws when no item matches.
                        Return strips.Where(Function(s) s IsNot Nothing).SelectMany(Function(s) s.Items.Cast(Of ToolStripItem)()).First(Function(i) i.Text IsNot Nothing AndAlso i.Text.StartsWith(Text))
                    End Function)
    End Function

    Public Shared Function Controls(Parent As Control) As IEnumerable(Of Control)
        ' Depth-first, each control followed by its descendants. Parent itself is not included.
        ' The list is built at once, so enumerating it later reads no live collections.
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c))).ToList()
    End Function

    ''' <summary>The open form titled Title (Nothing when none).</summary>
    Public Shared Function Dialog(Title As String) As Form
        ' Only visible forms count, so a hidden form with the same title gives Nothing.
        Return OnUi(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = Title AndAlso f.Visible))
    End Function

    ''' <summary>Presses the button showing Text on the form titled Title once it is enabled (BeginInvoke: it may open a modal dialog).</summary>
    Public Shared Sub Press(Title As String, Text As String, Optional Seconds As Integer = 60)
        ' Assigned inside the condition, so after WaitFor it holds the button that made the
        ' condition true.
        Dim button As Button = Nothing
        WaitFor(Function()
                    ' The button must be visible and enabled, so a wizard's Next button is waited
                    ' for while its page is still working.
                    button = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = Title AndAlso f.Visible).SelectMany(Function(f) Controls(f).OfType(Of Button)()).
                        FirstOrDefault(Function(b) b.Text = Text AndAlso b.Visible AndAlso b.Enabled)
                    Return button IsNot Nothing
                End Function, Seconds)
        ' BeginInvoke queues the click and returns at once. Invoke would block until a modal
        ' dialog opened by the click closes.
        Main.BeginInvoke(New Action(AddressOf button.PerformClick))
        ' Gives the UI thread time to handle the click before the next step looks at the windows.
        Thread.Sleep(300)
    End Sub

    ''' <summary>The gauges of the next measurement result window (clicking Start starts the measurement).</summary>
    Public Shared Function Measure(Start As Action) As List(Of AnalysisGaugeResult)
        ' A snapshot of the existing result windows, so that Except below finds only the new one.
        Dim before As List(Of frmMultiROIDIsplay) = OnUi(Function() Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().ToList())
        ' Start runs on the UI thread and is waited for, for example the Acquire item's
        ' PerformClick.
        OnUi(Start)
        Dim window As frmMultiROIDIsplay = Nothing
        WaitFor(Function()
                    window = Main.MdiChildren.OfType(Of frmMultiROIDIsplay)().Except(before).FirstOrDefault(Function(w) w.Recipe IsNot Nothing)
                    ' The engine must also be idle, so the gauges below are complete. The default
                    ' wait is 60 seconds.
                    Return window IsNot Nothing AndAlso AnalysisEngine.singleton.state = AnalysisEngine.State_t.IDLE
                End Function)
        ' The computed gauges of every ROI in the result's recipe, in one list. D2 and Coplanarity
        ' expect exactly one.
        Return OnUi(Function() window.Recipe.Descendants.OfType(Of ROI)().SelectMany(Function(r) r.CalculatedGauges).ToList())
    End Function
End Class

''' <summary>
''' DisableParallelization makes xunit run this collection by itself, after the parallel
''' collections.
''' </summary>
<CollectionDefinition("DFP station", DisableParallelization:=True)>
Public Class DfpStationCollection
    Implements ICollectionFixture(Of DfpStation)
End Class

''' <summary>
''' xunit creates one DfpStation for the whole collection and passes it to each DfpTests instance.
''' </summary>
<Collection("DFP station")>
Public Class DfpTests

    Private ReadOnly Station As DfpStation

    Public Sub New(Station As DfpStation)
        Me.Station = Station
    End Sub

    <Fact>
    Public Sub D1_CameraWindowOpensWithTheLiveFringeViewAndSendsTheConfiguratorSettings()
        ' Every test runs its shared body in the station's domain. Each body leaves the station in
        ' live view with its settings restored for the tests after it.
        Station.Run(AddressOf D1)
    End Sub
    Private Shared Sub D1()
        Assert.True(DriverMgr.singleton.drv_camera().GrabbingContinuously)
        Assert.Equal(SimulatedCameraTrigger.ModeValue.LiveView, DfpRun.Trigger.Mode)
        DfpRun.OnUi(Sub()
                        ' The configurator's settings reach the trigger only after Update.
                        ' StartLiveView then restarts the live view with them, which shows as
                        ' HorizontalLines "5".
                        frmDFPCamera.ProjectorConfigurator.Singleton.SetLineCount(1, 5)
                        frmDFPCamera.ProjectorConfigurator.Singleton.Update(DfpRun.Main)
                        frmDFPCamera.StartLiveView()
                    End Sub)
        Assert.Equal("5", DfpRun.Trigger.global_properties(ICameraTriggerDriver.PropertyName.HorizontalLines).val)
        Assert.True(DfpRun.OnUi(Function() DfpRun.Main.Enabled))
    End Sub

    <Fact>
    Public Sub D2_AcquireMeasuresTheProjectorSequenceAndShowsTheGaugesOfThePart()
        Station.Run(AddressOf D2)
    End Sub
    Private Shared Sub D2()
        Dim frames As Integer
        ' The handler keeps the count of full-field intensity frames of the last analysis to end.
        Dim count As EventMgr.ANALYSIS_END_delegate = Sub(e) frames = e.Intensity_FullField.Count
        AddHandler EventMgr.singleton.ANALYSIS_END, count
        ' Item("Acquire") is looked up here, when the delegate is made. Measure then runs that
        ' item's PerformClick on the UI thread.
        Dim gauges As List(Of AnalysisGaugeResult) = DfpRun.Measure(AddressOf DfpRun.Item("Acquire").PerformClick)
        ' Removed so that later measurements no longer write to this local.
        RemoveHandler EventMgr.singleton.ANALYSIS_END, count
        Assert.Equal(13, frames)
        Assert.InRange(gauges.Single().Value.val_as(VelmeRel.Utility.units.length.micron()), 5.0F, 25.0F)
        ' After the acquisition the trigger returns to live view. Waiting for it leaves the next
        ' test a station in live view.
        DfpRun.WaitFor(Function() DfpRun.Trigger.Mode = SimulatedCameraTrigger.ModeValue.LiveView)
    End Sub

    <Fact>
    Public Sub D3_AlignmentGridCrosshairsAndSquareRoiReachTheProjectorAndTheView()
        Station.Run(AddressOf D3)
    End Sub
    Private Shared Sub D3()
        ' The starting state is read rather than assumed. The second click below restores it.
        Dim visible As Boolean = UserConfiguration.Singleton.AlignmentGridVisible
        DfpRun.OnUi(AddressOf DfpRun.Item("Alignment Grid").PerformClick)
        Assert.Equal(Not visible, UserConfiguration.Singleton.AlignmentGridVisible)
        ' A shown grid puts "1" in VerticalLines and a hidden one puts "0".
        Assert.Equal(If(visible, "0", "1"), DfpRun.Trigger.global_properties(ICameraTriggerDriver.PropertyName.VerticalLines).val)
        DfpRun.OnUi(AddressOf DfpRun.Item("Alignment Grid").PerformClick)
        DfpRun.OnUi(AddressOf DfpRun.Item("Crosshairs").PerformClick)
        ' Each click toggles between the crosshair pattern and the disabled pattern, so two clicks
        ' leave the projector as before.
        Assert.Equal(DFPPatterns.CrosshairPattern, DfpRun.Trigger.Pattern)
        DfpRun.OnUi(AddressOf DfpRun.Item("Crosshairs").PerformClick)
        Assert.Equal(DFPPatterns.DisablePattern, DfpRun.Trigger.Pattern)
        ' The accuracy check's region squared from the viewer's menu (60 x 45 pixels: a quarter of the image).
        DfpRun.OnUi(Sub() DfpRun.Camera.AccuracyCheckModeEnabled = True)
        ' Finally turns accuracy check mode off even when an assertion fails, so the other tests
        ' see the standard view.
        Try
            DfpRun.OnUi(AddressOf DfpRun.Item("Square ROI Bounds").PerformClick)
            ' Squaring keeps the shorter side: 60 x 45 becomes 45 x 45.
            Assert.EndsWith("Size: 45 x 45", DfpRun.Item("Location").Text)
        Finally
            DfpRun.OnUi(Sub() DfpRun.Camera.AccuracyCheckModeEnabled = False)
        End Try
        ' The exception thrown on the UI thread comes back through Invoke. GetBaseException
        ' reaches the innermost one for its message. Here 2 lines is even and is refused.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() DfpRun.OnUi(Sub() DfpRun.Camera.ConfigureAlignmentLines(2, 3)))
        Assert.Contains("must be odd", ex.GetBaseException().Message)
    End Sub

    <Fact>
    Public Sub D4_SaveFullFieldImageWritesTheLiveImage()
        Station.Run(AddressOf D4)
    End Sub
    Private Shared Sub D4()
        ' The GUID in "N" format (32 hexadecimal digits) gives each run its own temporary file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "dfp-full-field-" & Guid.NewGuid().ToString("N") & ".png")
        ' The save method is private, so it is called by reflection. A failure inside it arrives
        ' wrapped in a TargetInvocationException.
        DfpRun.OnUi(Sub() GetType(frmDFPCamera).GetMethod("SaveFullFieldImage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(DfpRun.Camera, {file}))
        Using image As New Bitmap(file)
            ' The image has the simulated camera's 120 x 90 size from Engine.xml.
            Assert.Equal(New Size(120, 90), image.Size)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub D5_StatusLabelsShowTheExposureTheRegionAndTheFieldOfView()
        Station.Run(AddressOf D5)
    End Sub
    Private Shared Sub D5()
        ' Selecting a region makes the status strip show that region's values.
        Dim region = DfpRun.OnUi(Function() DfpRun.Camera.RecipeTool.AnnotationRegions().First())
        DfpRun.OnUi(Sub() region.Selected = True)
        Assert.StartsWith("Location: ", DfpRun.Item("Location").Text)
        ' The PAT item opens a modal dialog, so the click is queued; OnUi would wait until the
        ' dialog closed.
        DfpRun.Main.BeginInvoke(New Action(AddressOf DfpRun.Item("PAT:").PerformClick))
        DfpRun.WaitFor(Function() DfpRun.Dialog("Phase Amplitude Threshold") IsNot Nothing)
        DfpRun.OnUi(Sub() DfpRun.Controls(DfpRun.Dialog("Phase Amplitude Threshold")).OfType(Of NumericUpDown)().First().Value = 100)
        DfpRun.Press("Phase Amplitude Threshold", "OK")
        ' Deselecting and reselecting makes the status labels read the region's new threshold.
        DfpRun.OnUi(Sub() region.Selected = False)
        DfpRun.OnUi(Sub() region.Selected = True)
        Assert.Equal("PAT: 100.0", DfpRun.Item("PAT:").Text)
        Assert.StartsWith("Field Of View (mm): ", DfpRun.Item("Field Of View").Text)
        ' The exposure label and the camera's ShutterSpeed property both give 50.
        Assert.Equal("Camera Exposure: 50.0%", DfpRun.Item("Camera Exposure").Text)
        Assert.Equal(50.0F, CSng(DriverMgr.singleton.drv_camera().global_properties("ShutterSpeed").val))
    End Sub

    <Fact>
    Public Sub D6_D7_CalibrationWizardSavesTheCalibrationThatMeasurementsThenUse()
        Station.Run(AddressOf D6)
    End Sub
    Private Shared Sub D6()
        Dim camera As ICameraDriver = DriverMgr.singleton.drv_camera()
        ' The part's data file is set aside so the wizard sees the simulated camera without it.
        ' Finally puts it back.
        Dim part As String = camera.global_properties("Datafile").val
        camera.global_properties("Datafile").set("")
        Try
            ' The Z target: a flat part while the wizard runs (the XY target shows in the XY sequence);
            ' unsmoothed, as the 45-pixel blur would bend the borders of this small image.
            Dim calibration As DfpCalibration = CType(GetType(frmDFPCamera).GetField("mDfpCalibration", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(DfpRun.Camera), DfpCalibration)
            calibration.SmoothIterations = 0
            StartWizard()
            DfpRun.Press("DFP Calibration", "Next >", 60)
            ' Next turns enabled again once the page's capture and computation end, within 120
            ' seconds.
            DfpRun.WaitFor(Function() WizardButton("Next >").Enabled, 120)
            Assert.StartsWith("FOV = ", DfpRun.OnUi(Function() DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of Label)().First(Function(l) l.Text.StartsWith("FOV")).Text))
            DfpRun.Press("DFP Calibration", "Next >")
            DfpRun.Press("DFP Calibration", "Next >")
            ' Finish may take up to 300 seconds to become enabled.
            DfpRun.Press("DFP Calibration", "Finish", 300)
        Finally
            camera.global_properties("Datafile").set(part)
            ' Does nothing when the wizard has already closed after Finish.
            CloseWizard()
        End Try
        Assert.False(File.Exists(DfpStation.CalibrationFolder & "\FailedCalibrationTest.akx_disp"))
        Assert.True(File.Exists(DfpStation.CalibrationFolder & "\CameraCalibration.xml"))
        ' Three coefficient arrays, each the size of the camera image.
        Dim saved As VolumetricCalibration = frmDFPCamera.LoadDfpZcalibration()
        Assert.Equal(3, saved.coefficients.Length)
        Assert.Equal(camera.resolution, saved.coefficients(0).size)
        Assert.StartsWith("Last calibrated on", DfpRun.Item("Calibrate").ToolTipText)
        ' The part 1 mm above the calibration's zero: the calibration takes the projector's sensitivity out.
        Dim misumi As VelmeRel.MotionSystems.SingleAxisMisumi = Globals.Singleton.SingleAxisMisumi
        Dim start As Single = misumi.MisumiC1.CurrentPosition
        ' Raises the part 1 mm from the stage's present position.
        misumi.MoveTo(New VelmeRel.Utility.Single_w_length(start + 1, VelmeRel.Utility.units.length.millimeter))
        Try
            Dim calibrated As Single = Coplanarity()
            Globals.Singleton.DfpZcalibration = Nothing
            Dim raw As Single = Coplanarity()
            ' For example, a calibrated result of 20 µm passes only if the raw result exceeds 30
            ' µm.
            Assert.True(calibrated > 15 AndAlso calibrated < 25 AndAlso raw > calibrated + 10, "calibrated " & calibrated & ", raw " & raw)
        Finally
            misumi.MoveTo(New VelmeRel.Utility.Single_w_length(start, VelmeRel.Utility.units.length.millimeter))
            ' Finally puts back both the stage position and the saved calibration, even when a
            ' measurement fails.
            Globals.Singleton.DfpZcalibration = saved
        End Try
    End Sub

    Private Shared Function Coplanarity() As Single
        Return DfpRun.Measure(AddressOf DfpRun.Item("Acquire").PerformClick).Single().Value.val_as(VelmeRel.Utility.units.length.micron())
    End Function

    ''' <summary>The text of the wizard's event log.</summary>
    Private Shared Function EventLog() As String
        ' The wizard's only multiline TextBox is taken as its event log.
        Return DfpRun.OnUi(Function() DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of TextBox)().First(Function(t) t.Multiline).Text)
    End Function

    Private Shared Function WizardButton(Text As String) As Button
        ' First throws when the wizard has no button with this text.
        Return DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of Button)().First(Function(b) b.Text = Text)
    End Function

    ''' <summary>Ends the modal dialog of type TypeName with Result if a failed test left it open.</summary>
    Private Shared Sub CloseDialog(TypeName As String, Result As DialogResult)
        ' Setting DialogResult closes a modal form. ToList snapshots OpenForms because the loop
        ' closes forms.
        DfpRun.OnUi(Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = TypeName AndAlso f.Visible).ToList().ForEach(Sub(f) f.DialogResult = Result))
    End Sub

    ''' <summary>Cancels (or finishes) the wizard if a failed test left it open; ends its dialog when neither works.</summary>
    Private Shared Sub CloseWizard()
        Dim wizard As Form = DfpRun.Dialog("DFP Calibration")
        If wizard Is Nothing Then Return
        Dim leave As Func(Of Button) = Function() DfpRun.Controls(wizard).OfType(Of Button)().FirstOrDefault(Function(b) (b.Text = "Cancel" OrElse b.Text = "Finish") AndAlso b.Enabled)
        Try
            ' Waits up to 60 seconds for a page's work to end, as Cancel or Finish stays disabled
            ' while it runs.
            DfpRun.WaitFor(Function() Not wizard.Visible OrElse leave() IsNot Nothing, 60)
            ' The click is queued with BeginInvoke, as it may open a further modal window.
            DfpRun.OnUi(Sub() If wizard.Visible Then DfpRun.Main.BeginInvoke(New Action(AddressOf leave().PerformClick)))
            DfpRun.WaitFor(Function() Not wizard.Visible, 30)
        Finally
            ' If the wizard is still visible after 30 seconds, its modal loop is ended with
            ' Cancel.
            DfpRun.OnUi(Sub() If wizard.Visible Then wizard.DialogResult = DialogResult.Cancel)
        End Try
    End Sub

    Private Shared Sub StartWizard()
        ' Calibrate opens the modal wizard, so its click is queued. The three presses then take
        ' the first pages with their settings unchanged.
        DfpRun.Main.BeginInvoke(New Action(AddressOf DfpRun.Item("Calibrate").PerformClick))
        DfpRun.Press("DFP Calibration", "Next >")
        DfpRun.Press("DFP Calibration", "Next >")
        DfpRun.Press("DFP Calibration", "Next >")
    End Sub

    <Fact>
    Public Sub D6_SetupRefusesAZeroFieldOfViewAndCancelKeepsTheSavedFiles()
        Station.Run(AddressOf D6Cancel)
    End Sub
    Private Shared Sub D6Cancel()
        Dim recipe As akx_recipe = RecipeProcessor.singleton.AkxRecipe
        ' Each file path with its last-write ticks appended, so a rewritten file changes its
        ' entry. The array is empty when the folder does not exist.
        Dim files As String() = If(Directory.Exists(DfpStation.CalibrationFolder), Directory.GetFiles(DfpStation.CalibrationFolder).Select(Function(f) f & File.GetLastWriteTimeUtc(f).Ticks).ToArray(), {})
        DfpRun.Main.BeginInvoke(New Action(AddressOf DfpRun.Item("Calibrate").PerformClick))
        DfpRun.WaitFor(Function() DfpRun.Dialog("DFP Calibration") IsNot Nothing)
        ' Without an XY calibration the field of view is the user's, and a zero width keeps the setup page.
        ' The page keeps the choice for the next launch: the XY calibration is chosen again before cancelling.
        Dim xy As CheckBox = DfpRun.OnUi(Function() DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of CheckBox)().First(Function(c) c.Text = "Perform XY calibration"))
        ' OnClick is protected, so it is invoked by reflection. For a CheckBox with AutoCheck, it
        ' toggles Checked as a mouse click does.
        Dim click As Action = Sub() DfpRun.OnUi(Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(xy, {EventArgs.Empty}))
        Try
            click()
            ' The field of view's width is the NumericUpDown with three decimal places.
            DfpRun.OnUi(Sub() DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of NumericUpDown)().First(Function(n) n.DecimalPlaces = 3).Value = 0)
            DfpRun.Press("DFP Calibration", "Next >")
            ' The wizard stays on its setup page after Next.
            Assert.Equal("Calibration Setup", DfpRun.OnUi(Function() DfpRun.Controls(DfpRun.Dialog("DFP Calibration")).OfType(Of DesignTimeWizard.Wizard)().Single().Page.Title))
        Finally
            If Not DfpRun.OnUi(Function() xy.Checked) Then click()
            CloseWizard()
        End Try
        ' Cancelling leaves the same recipe object, live view, unchanged calibration files and the
        ' camera window in Standard mode.
        Assert.Same(recipe, RecipeProcessor.singleton.AkxRecipe)
        Assert.Equal(SimulatedCameraTrigger.ModeValue.LiveView, DfpRun.Trigger.Mode)
        Assert.Equal(files, If(Directory.Exists(DfpStation.CalibrationFolder), Directory.GetFiles(DfpStation.CalibrationFolder).Select(Function(f) f & File.GetLastWriteTimeUtc(f).Ticks).ToArray(), {}))
        Assert.Equal(frmDFPCamera.ModeValue.Standard, DfpRun.OnUi(Function() DfpRun.Camera.Mode))
    End Sub

    <Fact>
    Public Sub D6_XyCalibrationOfAnUnreadableTargetFailsAndStaysOnItsPage()
        Station.Run(AddressOf D6XyFails)
    End Sub
    Private Shared Sub D6XyFails()
        ' A step failing inside the capture loop (the first image set can't be saved) puts the stage
        ' and the capture settings back.
        Dim blocker As String = DfpStation.CalibrationFolder & "\Working\XY Calibration Image Set 01.akx_daq"
        Dim start As Single = DriverMgr.singleton.drv_part_motion().abs_pos().val_as(VelmeRel.Utility.units.length.micron)
        Try
            StartWizard()
            ' Created only after StartWizard has passed the first pages.
            Directory.CreateDirectory(blocker)
            DfpRun.Press("DFP Calibration", "Next >", 60)
            ' Back turns enabled once the failing step has ended.
            DfpRun.WaitFor(Function() WizardButton("< Back").Enabled, 120)
            Assert.Contains("Error:", EventLog())
            Assert.Equal(VelmeRel.DFP.DLPProjector.FringeShift2DirectionEnum.DefaultDirection.ToString(), DfpRun.Trigger.global_properties(ICameraTriggerDriver.PropertyName.FringeShift2Direction).val)
            Assert.False(RecipeProcessor.singleton.SkipRecipeAnalysis)
            ' Compared to one decimal place of a micron.
            Assert.Equal(start, DriverMgr.singleton.drv_part_motion().abs_pos().val_as(VelmeRel.Utility.units.length.micron), 1)
        Finally
            ' Directory.Delete without recursion, which is enough for the empty blocker.
            If Directory.Exists(blocker) Then Directory.Delete(blocker)
            CloseWizard()
        End Try

        Dim camera As ICameraDriver = DriverMgr.singleton.drv_camera()
        camera.global_properties("SimulateNoise").set(True)
        ' Noise this strong makes the target unreadable, so the XY calibration fails and Next
        ' stays disabled.
        camera.global_properties("NoiseMagnitude").set(500.0F)
        Try
            StartWizard()
            DfpRun.Press("DFP Calibration", "Next >", 60)
            DfpRun.WaitFor(Function() WizardButton("< Back").Enabled, 120)
            Assert.False(DfpRun.OnUi(Function() WizardButton("Next >").Enabled))
            Assert.Contains("Error: XY calibration failed", EventLog())
        Finally
            camera.global_properties("SimulateNoise").set(False)
            CloseWizard()
        End Try
    End Sub

    <Fact>
    Public Sub M17_StandbyPutsTheProjectorInStandbyUntilResume()
        Station.Run(AddressOf M17)
    End Sub
    Private Shared Sub M17()
        ' Standby opens a modal dialog, so the click is queued.
        DfpRun.Main.BeginInvoke(New Action(AddressOf DfpRun.Item("Standby").PerformClick))
        Try
            DfpRun.WaitFor(Function() DfpRun.Trigger.Mode = SimulatedCameraTrigger.ModeValue.Standby)
            Assert.False(DriverMgr.singleton.drv_camera().GrabbingContinuously)
            DfpRun.Press("Surface Measurement", "Resume", 30)
        Finally
            ' Closes the standby dialog with OK if a failed step left it open.
            CloseDialog("DfpProjectorStandbyDialog", DialogResult.OK)
        End Try
        DfpRun.WaitFor(Function() DfpRun.Trigger.Mode = SimulatedCameraTrigger.ModeValue.LiveView)
        ' Resuming restarts continuous grabbing together with live view.
        Assert.True(DriverMgr.singleton.drv_camera().GrabbingContinuously)
    End Sub

    <Fact>
    Public Sub M18_MeasurementSettingsReachTheProjectorSequence()
        Station.Run(AddressOf M18)
    End Sub
    Private Shared Sub M18()
        ' Only one level of the main menu is searched: the drop-down items of each top-level menu.
        Dim settings As ToolStripItem = DfpRun.OnUi(Function() DfpRun.Main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)()).First(Function(i) i.Text = "Measurement Settings..."))
        DfpRun.Main.BeginInvoke(New Action(AddressOf settings.PerformClick))
        Try
            DfpRun.WaitFor(Function() DfpRun.Dialog("Measurement Settings") IsNot Nothing)
            ' The first NumericUpDown in the dialog's only GroupBox sets the fringe steps, as the
            ' assertion on FringeSteps shows.
            DfpRun.OnUi(Sub() DfpRun.Controls(DfpRun.Dialog("Measurement Settings")).OfType(Of GroupBox)().Single().Controls.OfType(Of NumericUpDown)().First().Value = 3)
            DfpRun.Press("Measurement Settings", "OK")
            ' Applying the settings disables the main window until the trigger is back in live
            ' view.
            DfpRun.WaitFor(Function() DfpRun.Trigger.Mode = SimulatedCameraTrigger.ModeValue.LiveView AndAlso DfpRun.Main.Enabled)
            Assert.Equal("3", DfpRun.Trigger.global_properties(ICameraTriggerDriver.PropertyName.FringeSteps).val)
            Dim frames As Integer
            Dim count As EventMgr.ANALYSIS_END_delegate = Sub(e) frames = e.Intensity_FullField.Count
            AddHandler EventMgr.singleton.ANALYSIS_END, count
            DfpRun.Measure(AddressOf DfpRun.Item("Acquire").PerformClick)
            RemoveHandler EventMgr.singleton.ANALYSIS_END, count
            ' D2 counts 13 frames with the default settings.
            Assert.Equal(12, frames)
        Finally
            ' Finally closes the settings dialog if it is still open, then sets the fringe steps
            ' back to 4 and restarts live view for the later tests.
            CloseDialog("frmDfpSettings", DialogResult.Cancel)
            DfpRun.OnUi(Sub()
                            frmDFPCamera.ProjectorConfigurator.Singleton.SetFringeSteps(0, 4)
                            frmDFPCamera.ProjectorConfigurator.Singleton.Update(DfpRun.Main)
                            frmDFPCamera.StartLiveView()
                        End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub M20_ProjectorPositionControlTurnsTheRotaryStage()
        Station.Run(AddressOf M20)
    End Sub
    Private Shared Sub M20()
        Dim control As frmProjectorPositionControl = Globals.Singleton.DfpProjectorPositionControl
        ' The stage starts at the 40° from the user configuration. The values are compared to two
        ' decimal places.
        Assert.Equal(40.0F, DfpRun.OnUi(Function() control.AbsoluteAngle), 2)
        Dim window As ToolStripItem = DfpRun.OnUi(Function() DfpRun.Main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)()).First(Function(i) i.Text = "Projector Position Control"))
        DfpRun.OnUi(AddressOf window.PerformClick)
        Assert.True(DfpRun.OnUi(Function() control.Visible))
        ' The shift buttons take no focus, so they are clicked as the mouse clicks them (PerformClick needs focus).
        Dim left As Button = DfpRun.OnUi(Function() DfpRun.Controls(control).OfType(Of Button)().First(Function(b) b.Text = "<<<"))
        DfpRun.OnUi(Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(left, {EventArgs.Empty}))
        ' One click of <<< turns the stage from 40 to 40.5 degrees.
        Assert.Equal(40.5F, DfpRun.OnUi(Function() control.AbsoluteAngle), 2)
        DfpRun.OnUi(Sub() control.AbsoluteAngle = 30)
        Assert.Equal(30.0F, DfpRun.OnUi(Function() control.AbsoluteAngle), 2)
        ' An angle of 400 is refused, and the exception comes back through Invoke.
        Assert.ThrowsAny(Of Exception)(Sub() DfpRun.OnUi(Sub() control.AbsoluteAngle = 400))
    End Sub

End Class

''' <summary>
''' Without a collection these tests run in the test domain, with no station, and may run in
''' parallel.
''' </summary>
Public Class DfpDialogTests

    <Fact>
    Public Sub D8_ConfigurationDialogAndCameraSelectorGiveTheChoice()
        Dim lenses As New List(Of VelmeRel.LensController.LensControllerConfiguration)
        For Each name As String In {"A", "B"}
            lenses.Add(New VelmeRel.LensController.LensControllerConfiguration() With {.Name = name, .SourceFilename = Path.GetTempFileName()})
        Next
        Using dialog As New frmDfpConfigurationDialog(lenses)
            dialog.HighBitDepth = False
            Assert.False(dialog.HighBitDepth)
            Assert.Same(lenses(0), dialog.LensConfiguration)
            ' A new object with only lenses(1)'s file selects lenses(1) itself, so the setter
            ' matches by SourceFilename.
            dialog.LensConfiguration = New VelmeRel.LensController.LensControllerConfiguration() With {.SourceFilename = lenses(1).SourceFilename}
            Assert.Same(lenses(1), dialog.LensConfiguration)
        End Using
        ' The getter throws when the dialog was given no configurations.
        Assert.ThrowsAny(Of Exception)(Function() New frmDfpConfigurationDialog().LensConfiguration)
        lenses.ForEach(Sub(l) File.Delete(l.SourceFilename))

        ' A simulated Basler camera registered under serial 40000042. Finally removes it even if
        ' an assertion fails.
        Dim camera As Basler.Pylon.ICameraInfo = Basler.Pylon.SimulatedCameras.Add("acA1920-40um", "40000042", New Bitmap(8, 8))
        Try
            Using selector As New frmCameraSelector(New List(Of Basler.Pylon.ICameraInfo) From {camera})
                Assert.Equal("40000042", selector.SelectedCamera)
                ' Choosing "Simulated" makes SelectedCamera Nothing.
                selector.Controls.OfType(Of ComboBox)().Single().SelectedItem = "Simulated"
                Assert.Null(selector.SelectedCamera)
            End Using
        Finally
            Basler.Pylon.SimulatedCameras.Remove("40000042")
        End Try
        ' The selector's constructor throws for an empty camera list.
        Assert.ThrowsAny(Of Exception)(Function() New frmCameraSelector(New List(Of Basler.Pylon.ICameraInfo)))
    End Sub

End Class
