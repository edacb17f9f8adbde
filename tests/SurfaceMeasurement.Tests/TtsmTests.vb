Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.MotionSystems
Imports VelmeRel.PartTracking
Imports VelmeRel.Utility

''' <summary>
''' The TTSM-JS station in a child process. The program's code-reader licence check refuses
''' (the stand-in finds neither the part-tracking dongle nor the code-reader licence), so a run here
''' stands in for both and tries what lies behind the check: the station starts as frmMain joins it,
''' then the run drives it as a user would.
''' </summary>
Public Module TtsmRun

    ''' <summary>
    ''' A TTSM-JS station file whose scanning camera sees Codes, one Data Matrix code a half of its frame
    ''' (drawn mirrored: the program reads this camera with ReverseX).
    ''' </summary>
    Public Function Station(Codes As String(), Optional Devices As String = "") As String
        ' Each station gets its own folder under the temp path, so the frame and the Engine.xml of
        ' parallel or repeated runs never share files.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TtsmStation." & Guid.NewGuid().ToString("N"))).FullName
        ' The frame is 800 by 400 pixels, two 400-pixel halves; with an empty Codes array the
        ' frame stays plain white.
        Using frame As New Bitmap(800, 400), g As Graphics = Graphics.FromImage(frame)
            g.Clear(Color.White)
            ' These two transforms map x to 800 − x, so the drawing is mirrored. For example, code
            ' 0 drawn at x 120–280 lands at pixels 520–680 of the saved file, and code 1 lands at
            ' 120–280. A third code would fall off the frame at −280 to −120.
            g.TranslateTransform(800, 0)
            g.ScaleTransform(-1, 1)
            ' Each code is rendered at 160 by 160 pixels, which leaves a 120-pixel white margin
            ' around it in its half.
            Dim writer As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.DATA_MATRIX, .Options = New ZXing.Common.EncodingOptions With {.Width = 160, .Height = 160}}
            For i As Integer = 0 To Codes.Length - 1
                g.DrawImage(writer.Write(Codes(i)), 120 + 400 * i, 120)
            Next
            frame.Save(Path.Combine(folder, "codes.png"), Imaging.ImageFormat.Png)
        End Using
        Dim file As String = Path.Combine(folder, "Engine.xml")
        ' The station has the TTSM-JS equipment, two Animatics stages on COM5 (100 mm travel) and
        ' COM4 (410 mm travel) at position 0, and a device list. A non-empty Devices replaces the
        ' default camera entirely, so callers that add a device must include the camera
        ' themselves, as the PLC test does with Camera & ….
        IO.File.WriteAllText(file, "<Engine><Equipment>EQUIPMENT_TTSM_JS</Equipment><Camera Datafile=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.akx_disp") & """/>" &
                             "<Device Type=""AnimaticsStage"" Port=""COM5"" Travel=""100 mm"" Position=""0 mm""/><Device Type=""AnimaticsStage"" Port=""COM4"" Travel=""410 mm"" Position=""0 mm""/>" &
                             If(Devices = "", TtsmTests.Camera, Devices) & "</Engine>")
        Return file
    End Function

    ''' <summary>
    ''' This field is set only when the program hands over its main form, so UI and WaitFor must not
    ''' be called before that.
    ''' </summary>
    Private Main As frmMain
    ''' <summary>
    ''' This holds a one-shot answer for the next modal dialog. The timer clears it before calling
    ''' it, so each assignment answers exactly one dialog and must be made before the click that
    ''' opens that dialog.
    ''' </summary>
    Private Dialog As Action(Of Form)
    ''' <summary>
    ''' These findings are written out as lines when the run ends, whether it succeeded or failed.
    ''' </summary>
    Private ReadOnly Results As New List(Of String)

    ''' <summary>
    ''' Starts the station with the licence present; once the camera window shows, Steps runs off the UI
    ''' thread; its findings ("name=value" lines) go to the file Args(0) and the process ends.
    ''' </summary>
    Private Sub Run(Args As String(), Steps As Action)
        ' The static fields are set by reflection to True before the program starts, so its checks
        ' find them already set.
        For Each licence As String In {"mDongleFound", "mCodeLicenseFound"}
            GetType(PartTracker).GetField(licence, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
        Next
        ProgramRun.Run(Function(caption) caption = "Homing Sequence Confirmation",
                       Sub(m)
                           Main = m
                           ' This timer runs on the UI thread every 100 ms. It keeps ticking while
                           ' a modal dialog's nested message loop runs, which is what lets it
                           ' answer dialogs that block a Menu click.
                           Dim dialogs As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                           AddHandler dialogs.Tick, Sub()
                                                        ' Message boxes are skipped, so Dialog only ever
                                                        ' answers the program's own modal forms.
                                                        Dim d As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f.GetType().Name <> "MessageBoxForm")
                                                        ' Dialog is copied to a local first because the test
                                                        ' thread may assign a new answer at any moment; the
                                                        ' copy is the one cleared and called.
                                                        Dim answer As Action(Of Form) = Dialog
                                                        If d IsNot Nothing AndAlso answer IsNot Nothing Then Dialog = Nothing : answer(d)
                                                    End Sub
                           ProgramRun.Drive(m, Steps, Sub(failure)
                                                          ' A failure's text is folded onto one line, since
                                                          ' Child reads the results file line by line and
                                                          ' splits each line at its first '='.
                                                          If failure IsNot Nothing Then Results.Add("error=" & failure.ToString().Replace(vbLf, " | "))
                                                          File.WriteAllLines(Args(0), Results)
                                                      End Sub)
                       End Sub)
    End Sub

    Private Function UI(Of T)(F As Func(Of T)) As T
        ' Invoke runs F on the UI thread and blocks the caller until it returns, so results read
        ' here are consistent with the form's state.
        Return CType(Main.Invoke(F), T)
    End Function

    Private Sub UI(A As Action)
        Main.Invoke(A)
    End Sub

    ''' <summary>
    ''' WaitFor polls Done on the UI thread every 100 ms, so Done may read controls. It throws
    ''' TimeoutException once Seconds have passed without Done returning True.
    ''' </summary>
    Private Sub WaitFor(Done As Func(Of Boolean), Optional Seconds As Integer = 60)
        Dim until As Date = Date.Now.AddSeconds(Seconds)
        Do Until UI(Done)
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    Private Sub Note(Name As String, Value As Object)
        ' The invariant culture keeps numbers and booleans free of the machine's locale, for
        ' example "True" or "50000". Name must not contain '=' and must not repeat, because Child
        ' builds a dictionary keyed on the text before the first '='.
        Results.Add(Name & "=" & Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>Chooses the scanning camera's context-menu item Text.</summary>
    Private Sub Menu(Text As String)
        ' Only the first control of the scanning camera window is used, and it must carry a
        ' ContextMenuStrip. If the item opens a modal dialog, this Invoke does not return until
        ' the Dialog answer closes it.
        UI(Sub() CameraProgram.Item(Globals.Singleton.ScanningCamera.Controls(0).ContextMenuStrip.Items, Text).PerformClick())
    End Sub

    ''' <summary>Waits until the station's start has passed the TTSM-JS block (its Window menu item is added last).</summary>
    Private Sub Started()
        ' This polls the main menu until the Scanning Camera item exists.
        WaitFor(Function() CameraProgram.Item(Main.MainMenuStrip.Items, "Scanning Camera") IsNot Nothing)
    End Sub

    ''' <summary>The start alone: what it left initialized once it logged its TTSM-JS outcome and no message box is open (a refused PLC ends it at its box).</summary>
    Public Sub Start(Args As String())
        Run(Args, Sub()
                      ' In VB, AndAlso binds tighter than OrElse, so the wait ends either when the
                      ' PLC is initialized, or when the log mentions TTSM-JS and no message box is
                      ' open. The log is read from the user folder named by XDG_CONFIG_HOME.
                      WaitFor(Function() Globals.Singleton.Ttsm_Plc.Initialized OrElse File.ReadAllText(ProgramRun.UserFolder(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")) & "/SM.log").Contains("TTSM-JS") AndAlso Not Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "MessageBoxForm"))
                      Note("camera", UI(Function() Globals.Singleton.ScanningCamera.Initialized))
                      Note("plc", UI(Function() Globals.Singleton.Ttsm_Plc.Initialized))
                  End Sub)
    End Sub

    ''' <summary>R1: the scanning camera window, the light that follows it, its scan into frmMain's per-region serial numbers.</summary>
    Public Sub ScanningCamera(Args As String())
        Run(Args, Sub()
                      Started()
                      Dim cam As frmScanningCamera = Globals.Singleton.ScanningCamera
                      ' Region A covers x 0–400 and region B covers x 400–800 of the 800 by 400
                      ' frame. With the two codes drawn by Station, the test expects A to read the
                      ' first code and B the second.
                      UI(Sub() cam.Regions = New NormalizedRectangleWithShapeList(True) From {
                             New NormalizedRectangleWithShape("A", Shape.Rectangle, New NormalizedRectangle(New RectangleF(0, 0, 400, 400), New Size(800, 400))),
                             New NormalizedRectangleWithShape("B", Shape.Rectangle, New NormalizedRectangle(New RectangleF(400, 0, 400, 400), New Size(800, 400)))})
                      UI(Sub() CameraProgram.Item(Main.MainMenuStrip.Items, "Scanning Camera").PerformClick())
                      ' Clicking the menu item makes the scanning camera window the active MDI
                      ' child; the light is read only after that has happened.
                      WaitFor(Function() Main.ActiveMdiChild Is cam)
                      Note("light", UI(Function() Globals.Singleton.Ttsm_Plc.ScanningLight))
                      ' Single requires exactly one frmCamera among the MDI children. Activating
                      ' it moves focus away from the scanning camera, and the light is read again.
                      UI(Sub() Main.MdiChildren.OfType(Of frmCamera)().Single().Activate())
                      Note("lightElsewhere", UI(Function() Globals.Singleton.Ttsm_Plc.ScanningLight))
                      UI(Sub() Globals.Singleton.TtsmMachineControls.LoadOnAcquire = True)
                      ' Load is called with LoadOnAcquire set; the wait that follows expects it to
                      ' produce LastScanResults.
                      UI(Sub() Globals.Singleton.TtsmMachineControls.Load())
                      WaitFor(Function() Globals.Singleton.LastScanResults IsNot Nothing)
                      For Each region In UI(Function() Globals.Singleton.LastScanResults)
                          ' Each region may hold several decodes, and only the last one is noted,
                          ' under the name "code" plus the region key.
                          Note("code" & region.Key, region.Value.Last().DecodedString)
                      Next
                      For Each region In UI(Function() RecipeProcessor.singleton.MetadataOverridePerROI)
                          ' This reads the serial number that frmMain kept for each region, keyed
                          ' by the region name.
                          Note("serial" & region.Key, region.Value(AcquisitionInfo.PropertyName.SerialNumberId))
                      Next
                  End Sub)
    End Sub

    ''' <summary>R1: the scanning camera's context menu: exposure time, scan settings, light compensation, save image.</summary>
    Public Sub ScanningCameraMenu(Args As String())
        Run(Args, Sub()
                      Started()
                      Dim cam As frmScanningCamera = Globals.Singleton.ScanningCamera
                      Dialog = Sub(d)
                                   ' The exposure dialog must contain exactly one NumericUpDown.
                                   Dim box As NumericUpDown = CameraProgram.Find(Of NumericUpDown)(d).Single()
                                   box.Text = "999999"
                                   ' Enter is raised so the control takes in the typed text, and
                                   ' so limits its value, before OK is pressed. The test expects
                                   ' 50000.
                                   CameraProgram.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                   CameraProgram.Press(d, "OK")
                               End Sub
                      Menu("Exposure Time")
                      Note("exposure", UI(Function() cam.CameraExposureTime))
                      ' Only region A is left, now over x 400–800.
                      UI(Sub() cam.Regions = New NormalizedRectangleWithShapeList(True) From {New NormalizedRectangleWithShape("A", Shape.Rectangle, New NormalizedRectangle(New RectangleF(400, 0, 400, 400), New Size(800, 400)))})
                      Dialog = Sub(d)
                                   ' Both codes have seven characters, so an expected length of 3
                                   ' accepts neither and region A gets no serial number (count
                                   ' "0").
                                   DirectCast(d, PartTracker.frmDatamatrixCodeReaderSettingsDialog).DatamatrixCodeReaderSettingsGui.Settings = New PartTracker.DatamatrixCodeReaderSettings With {.ExpectedLength = 3}
                                   CameraProgram.Press(d, "OK")
                               End Sub
                      Menu("Scan Settings")
                      Menu("Scan")
                      Note("serialsOfLength3", UI(Function() RecipeProcessor.singleton.MetadataOverridePerROI("A").Count))
                      Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/Velmerel/Surface Measurement"
                      ' The folder may not exist before the first capture, hence the empty list;
                      ' files already present are remembered so that only the new ones are
                      ' counted.
                      Dim before As String() = If(Directory.Exists(folder), Directory.GetFiles(folder, "ScanningCameraLightCompensation*.akx_daq"), {})
                      Menu("Capture Light Compensation")
                      Dim captured As String() = Directory.GetFiles(folder, "ScanningCameraLightCompensation*.akx_daq").Except(before).ToArray()
                      Note("compensation", UI(Function() Globals.Singleton.IsmExternalCameraLightCompensation IsNot Nothing) & " " & captured.Length)
                      ' The captured files are deleted so that later runs start from the same set.
                      Array.ForEach(captured, AddressOf IO.File.Delete)
                      Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
                      Dialog = Sub(d)
                                   ' The editable combo box (DropDown style) is the one that takes
                                   ' the file name; the full temp path is typed into it.
                                   CameraProgram.Find(Of ComboBox)(d).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                   CameraProgram.Press(d, "Save")
                               End Sub
                      Menu("Save Image")
                      ' Bitmap keeps its file open until it is disposed, so the Delete has to come
                      ' after this Using block.
                      Using saved As New Bitmap(file)
                          Note("saved", saved.Size)
                          ' This counts the distinct red values along row 200 across all 800
                          ' columns; a flat image gives 1.
                          Note("levels", Enumerable.Range(0, 800).Select(Function(x) saved.GetPixel(x, 200).R).Distinct().Count())
                      End Using
                      IO.File.Delete(file)
                  End Sub)
    End Sub

    ''' <summary>R2: the PLC's registers and poller, the sample loader with its Start and E-Stop buttons, the module loader.</summary>
    Public Sub Loader(Args As String())
        Run(Args, Sub()
                      Started()
                      Dim plc As TtsmPlc = Globals.Singleton.Ttsm_Plc
                      ' A concurrent queue is used because AlarmChanged may be raised off the test
                      ' thread. The handler captures the variable, not the queue, which matters at
                      ' the reassignment further down.
                      Dim alarms As New Concurrent.ConcurrentQueue(Of Integer)
                      AddHandler plc.AlarmChanged, Sub(sender, list) alarms.Enqueue(list.Count)
                      ' Writing 1 to register 27 of the simulated PLC on COM1 is expected to raise
                      ' two AlarmChanged events, with lists of 1 and then 0 alarms ("1,0").
                      VelmeRel.Modbus.SimulatedPlc.Station("COM1").Write(27, {CShort(1)})
                      WaitFor(Function() alarms.Count >= 2, 5)
                      Note("alarms", String.Join(",", alarms))
                      UI(Sub() plc.IncrementCycleCounter())
                      Note("cycles", UI(Function() plc.StageCycleCounter.Count))
                      ' −25536 is the 16-bit pattern of 40000 (65536 − 25536). The test expects
                      ' the counter to read 40000, so it must treat the register as unsigned.
                      VelmeRel.Modbus.SimulatedPlc.Station("COM1").Write(33, {CShort(-25536)})
                      Note("cyclesAbove32767", UI(Function() plc.StageCycleCounter.Count))
                      UI(Sub() plc.ScanningLight = True)
                      Note("status", UI(Function() plc.Status))
                      Dim sample As TtsmMachineControls = Globals.Singleton.TtsmMachineControls
                      UI(Sub() sample.Load())
                      ' This is read right after Load returns, while the move runs; the test
                      ' expects "Loading..." with the main form disabled.
                      Note("loading", UI(Function() sample.LoadUnloadProgressIndicator.Text & " " & Main.Enabled))
                      WaitFor(Function() Main.Enabled, 10)
                      Note("sample", UI(Function() sample.SampleLoaderPosition))
                      UI(Sub() sample.Unload())
                      ' The wait requires both the main form re-enabled and the loader at Unload,
                      ' so the module loader steps start from a finished unload.
                      WaitFor(Function() Main.Enabled AndAlso sample.SampleLoaderPosition = TtsmMachineControls.SampleLoaderPositionValue.Unload, 10)
                      Dim modules As ModuleLoaderControls = Globals.Singleton.ModuleLoaderControls
                      Dim moves As New List(Of String)
                      AddHandler modules.LoaderMoveStart, Sub(sender, destination) moves.Add("start " & destination.ToString())
                      AddHandler modules.LoaderMoveEnd, Sub(sender, destination) moves.Add("end " & destination.ToString())
                      ' The module loader's control is placed in the same parent as the sample
                      ' loader's control.
                      UI(Sub() sample.Control.Parent.Controls.Add(modules.Control))
                      UI(Sub() modules.Load(True))
                      Note("module", UI(Function() modules.LoaderPosition))
                      UI(Sub() modules.Unload(True))
                      ' Load(True) and Unload(True) run inside a single Invoke each, and the test
                      ' expects both start and end events recorded by the time this is read:
                      ' "start Load,end Load,start Unload,end Unload" with position Unload.
                      Note("moduleMoves", String.Join(",", moves) & " " & UI(Function() modules.LoaderPosition.ToString()))
                      UI(Sub() CameraProgram.Find(Of Button)(modules.Control).Single(Function(b) b.Text = "Release Brake").PerformClick())
                      Note("brake", UI(Function() CameraProgram.Find(Of Button)(modules.Control).Single(Function(b) b.Text = "Release Brake").Enabled))
                      ' The panel with its configuration (the program's internal licence shows it) tells the encoder drift over trips.
                      Dim configured As ModuleLoaderControls = UI(Function() New ModuleLoaderControls(True))
                      UI(Sub() sample.Control.Parent.Controls.Add(configured.Control))
                      UI(Sub() configured.Load(True))
                      UI(Sub() configured.Unload(True))
                      ' The label is looked up by its prefix because its number changes. It is
                      ' read after one load/unload trip, then again after Reset, where the test
                      ' expects "n/a".
                      Dim drift = Function() CameraProgram.Find(Of Label)(configured.Control).Single(Function(l) l.Text.StartsWith("Max Enc Del")).Text
                      Note("drift", UI(drift))
                      UI(Sub() CameraProgram.Find(Of Button)(configured.Control).Single(Function(b) b.Text = "Reset").PerformClick())
                      Note("driftReset", UI(drift))
                      ' Input 5 of the COM5 stage is set and then cleared; the test expects the
                      ' E-Stop form to appear and then hide again, within 5 s each.
                      SingleAxisAnimatics.SetInput("COM5", 5, True)
                      WaitFor(Function() Application.OpenForms.OfType(Of frmEStop)().Any(Function(f) f.Visible), 5)
                      SingleAxisAnimatics.SetInput("COM5", 5, False)
                      WaitFor(Function() Not Application.OpenForms.OfType(Of frmEStop)().Any(Function(f) f.Visible), 5)
                      Dim windows As Integer = UI(Function() Main.MdiChildren.Length)
                      UI(Sub() sample.LoadOnAcquire = True)
                      UI(Sub() sample.UnloadAfterAcquire = True)
                      ' With LoadOnAcquire and UnloadAfterAcquire set, input 4 is expected to
                      ' start an acquisition. This is seen as a new MDI child appearing and the
                      ' main form becoming enabled again.
                      SingleAxisAnimatics.SetInput("COM5", 4, True)
                      WaitFor(Function() Main.MdiChildren.Length > windows AndAlso Main.Enabled, 60)
                      SingleAxisAnimatics.SetInput("COM5", 4, False)
                      Note("acquired", True)
                      UI(Sub() plc.Shutdown())
                      ' The earlier handler still enqueues into whichever queue this variable
                      ' holds, so the new queue counts only events raised after Shutdown; the test
                      ' expects 0 after one second.
                      alarms = New Concurrent.ConcurrentQueue(Of Integer)
                      VelmeRel.Modbus.SimulatedPlc.Station("COM1").Write(27, {CShort(1)})
                      Thread.Sleep(1000)
                      Note("alarmsAfterShutdown", alarms.Count)
                  End Sub)
    End Sub

    ''' <summary>R2: a blocking load of the module loader that starts between its sensors.</summary>
    Public Sub ModuleLoad(Args As String())
        Run(Args, Sub()
                      Started()
                      Dim modules As ModuleLoaderControls = Globals.Singleton.ModuleLoaderControls
                      ' The module loader's control needs the same parent here as in Loader before
                      ' Load is called.
                      UI(Sub() Globals.Singleton.TtsmMachineControls.Control.Parent.Controls.Add(modules.Control))
                      UI(Sub() modules.Load(True))
                      Note("module", UI(Function() modules.LoaderPosition))
                  End Sub)
    End Sub

End Module

Public Class TtsmTests

    ''' <summary>
    ''' This is the default scanning camera device. Its image path is relative to the station folder
    ''' that holds codes.png, and tests swap the model to present another camera.
    ''' </summary>
    Friend Const Camera As String = "<Device Type=""PylonCamera"" Model=""acA4112-20um"" Serial=""40000001"" Image=""codes.png""/>"

    ''' <summary>Runs Scenario on Station; its findings, or Nothing when the program ended by itself. Log gets SM.log.</summary>
    Private Shared Function Child(Scenario As String, Station As String, Optional ByRef Log As String = Nothing) As Dictionary(Of String, String)
        ' Each child run gets a fresh user-data root, so its SM.log and results file are its own.
        Dim root As String = ProgramRun.NewUserData()
        Dim output As String = Path.Combine(root, "results.txt")
        ' A run that wrote its findings has done its work, whatever code Mono ends it with.
        Dim code As Integer = ExitRun.RunChild("TtsmRun." & Scenario, root, Station, Minutes:=4, Args:="""" & output & """")
        ' The run is judged by whether it wrote its results, not only by its exit code.
        Assert.True(code = 0 OrElse File.Exists(output), "The run ended with " & code & ".")
        ' Backslashes are turned into forward slashes so the log path works with the '/' that is
        ' appended.
        Log = File.ReadAllText(ProgramRun.UserFolder(root).Replace("\", "/") & "/SM.log")
        ' No results file means the program ended before the scenario finished, for example when a
        ' refused PLC closed it.
        If Not File.Exists(output) Then Return Nothing
        Dim lines As String() = File.ReadAllLines(output)
        ' Any failure line fails the test here, before the lookups that follow.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("error="))
        ' Each line is split at its first '=', so values such as Size text may themselves contain
        ' '='.
        Return lines.ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)), Function(l) l.Substring(l.IndexOf("="c) + 1))
    End Function

    <Fact>
    Public Sub R1_ScanningCameraReadsTheCodeOfEachRegionAndFrmMainKeepsThemAsSerialNumbers()
        Dim r = Child("ScanningCamera", TtsmRun.Station({"SN-1001", "SN-2002"}))
        Assert.Equal({"True", "False"}, {r("light"), r("lightElsewhere")})
        Assert.Equal({"SN-1001", "SN-2002"}, {r("codeA"), r("codeB")})
        Assert.Equal({"SN-1001", "SN-2002"}, {r("serialA"), r("serialB")})
    End Sub

    <Fact>
    Public Sub R1_ScanningCameraMenuRefusesAnExposureOutOfRangeAndAppliesScanSettingsAndLightCompensation()
        Dim r = Child("ScanningCameraMenu", TtsmRun.Station({"SN-1001", "SN-2002"}))
        ' 999999 µs typed: the dialog keeps its maximum, 0.5 % of the camera's 10 s.
        Assert.Equal("50000", r("exposure"))
        ' A code of another length than the settings expect gives no serial number.
        Assert.Equal("0", r("serialsOfLength3"))
        Assert.Equal("True 1", r("compensation"))
        ' The saved grab of the scene the compensation was captured on is flat.
        Assert.Equal({"{Width=800, Height=400}", "1"}, {r("saved"), r("levels")})
    End Sub

    <Fact>
    Public Sub R1_StartWithoutTheScanningCameraLogsItAndGoesOnWithoutTheTtsmParts()
        Dim log As String = Nothing
        ' An empty Codes array gives a blank frame, and the other camera model means no scanning
        ' camera is found.
        Dim r = Child("Start", TtsmRun.Station({}, Camera.Replace("acA4112-20um", "acA1300-60gm")), log)
        Assert.Contains("TTSM-JS scanning camera not detected.", log)
        Assert.Equal({"False", "False"}, {r("camera"), r("plc")})
    End Sub

    <Fact>
    Public Sub R2_PlcLoadersAndButtonsWorkOnTheirStandIns()
        Dim r = Child("Loader", TtsmRun.Station({"SN-1001"}))
        ' "1" for status is the value read after the scanning light was switched on.
        Assert.Equal({"1,0", "1", "40000", "1"}, {r("alarms"), r("cycles"), r("cyclesAbove32767"), r("status")})
        Assert.Equal({"Loading... False", "Load", "True"}, {r("loading"), r("sample"), r("acquired")})
        Assert.Equal({"Load", "start Load,end Load,start Unload,end Unload Unload", "False"}, {r("module"), r("moduleMoves"), r("brake")})
        Assert.Matches("^Max Enc Del: \d+$", r("drift"))
        Assert.Equal({"Max Enc Del: n/a", "0"}, {r("driftReset"), r("alarmsAfterShutdown")})
        ' A blocking load from between the sensors first finds the unload sensor, then loads.
        Dim station As String = TtsmRun.Station({"SN-1001"})
        ' Only the COM4 stage's start position is moved, from 0 to 50 mm.
        File.WriteAllText(station, File.ReadAllText(station).Replace("Travel=""410 mm"" Position=""0 mm""", "Travel=""410 mm"" Position=""50 mm"""))
        Assert.Equal("Load", Child("ModuleLoad", station)("module"))
    End Sub

    <Fact>
    Public Sub R2_PlcOfAnotherDeviceIdIsRefusedAndTheProgramEnds()
        Dim log As String = Nothing
        ' The PLC device is added after the camera, and its DeviceId of 951 is refused. The
        ' program ends by itself, so Child returns Nothing and only the log is checked.
        Assert.Null(Child("Start", TtsmRun.Station({}, Camera & "<Device Type=""TtsmPlc"" Port=""COM1"" DeviceId=""951""/>"), log))
        Assert.Contains("TTSM-JS initialization error:" & vbLf & "An Error occurred initializing the PLC: " & vbLf & "An error occurred initializing the PLC: " & vbLf & "Incorrect DeviceID: 951 (Expecting 950)", log)
    End Sub

End Class
