Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility
Imports ZedGraph

''' <summary>
''' The oven station of the thermal profiler: the camera station on the TherMoire_AXP3_500C
''' platform (whose profiler acts on thermocouple warnings) with a fast oven, started in an
''' application domain of its own (the engine serves one station a domain).
''' </summary>
Public Class ThermalStation
    ''' <summary>
    ''' Created once for the station: a temporary folder holding Gratings.xml, into which the
    ''' constructor also writes Engine.xml and the two profiles every test of the collection uses.
    ''' </summary>
    Public ReadOnly Root As String = ProgramRun.NewUserData()
    ''' <summary>
    ''' A proxy to the ThermalRun built in the station's domain; each call on it runs there.
    ''' </summary>
    Private ReadOnly mRunner As ThermalRun

    Public Sub New()
        Dim engine As String = Path.Combine(Root, "Engine.xml")
        ' The four thermocouples set here are what the table's colTC1 to colTC4 columns and
        ' StartRun's active thermocouples 0 to 3 rely on.
        File.WriteAllText(engine, "<Engine><Equipment>Thermoire</Equipment><BasePlatform>TherMoire_AXP3_500C</BasePlatform><Camera Datafile=""" &
                          Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.akx_disp") & """/><TemperatureController Thermocouples=""4"" RatePerSecond=""10""/></Engine>")
        ' With 2 s steps the points at steps 0, 2 and 5 span 0 to 10 s, giving 11 one-second rows;
        ' the two SET_TEMPERATURE actions fall at 4 s and 10 s, where the acquisitions happen. The
        ' gauge passes while thermocouple 1's maximum stays under 100.
        File.WriteAllText(Path.Combine(Root, "Run.akx_profile"), "<InputProfile StepDuration=""2 s""><Point Step=""0"" Setpoint=""25 °C""/><Point Step=""2"" Setpoint=""30 °C""/>" &
                          "<Point Step=""5"" Setpoint=""30 °C""/><Action Step=""2"" Action=""SET_TEMPERATURE"" Value=""30 °C""/><Action Step=""5"" Action=""SET_TEMPERATURE"" Value=""30 °C""/>" &
                          "<ProfileGauge Thermocouple=""1"" Gauge=""MaximumTemperature"" Logic=""LessThan"" Limit=""100"" Nominal=""30 °C""/></InputProfile>")
        ' A flat 900-step profile at 25 °C, long enough to keep a run going while a test acts on
        ' it, and with rows 200 and 400 for the auto scroll check.
        File.WriteAllText(Path.Combine(Root, "Long.akx_profile"), "<InputProfile><Point Step=""0"" Setpoint=""25 °C""/><Point Step=""900"" Setpoint=""25 °C""/><Action Step=""900"" Action=""SET_TEMPERATURE"" Value=""25 °C""/></InputProfile>")
        ' The current values are kept so that the Finally block can put them back.
        Dim config As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), station As String = Environment.GetEnvironmentVariable(StationSettings.EnvironmentVariable)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Environment.SetEnvironmentVariable(StationSettings.EnvironmentVariable, engine)
        Try
            ' The new domain gets this domain's setup, so it finds the test assembly in the same
            ' base directory.
            Dim domain As AppDomain = AppDomain.CreateDomain("Thermal station", Nothing, AppDomain.CurrentDomain.SetupInformation)
            ' ThermalRun is a MarshalByRefObject, so the instance is created in the new domain and
            ' only a proxy comes back; its Shared fields live in that domain, not this one.
            mRunner = CType(domain.CreateInstanceAndUnwrap(GetType(ThermalRun).Assembly.FullName, GetType(ThermalRun).FullName), ThermalRun)
            ' Start returns only once the profiler window is visible, so both environment
            ' variables are still set while the program reads them at start.
            mRunner.Start(Root)
        Finally
            ' The program has read both (and keeps its settings file by name): the other stations get theirs back.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
            ' A variable that was unset before gets Nothing and so is removed again.
            Environment.SetEnvironmentVariable(StationSettings.EnvironmentVariable, station)
        End Try
    End Sub

    Public Sub Run(Body As Action)
        ' The scenarios are Shared methods, so the delegate has no target object to carry across
        ' the domain boundary.
        mRunner.Run(Body)
    End Sub
End Class

''' <summary>
''' The program in the station's domain, its profiler opened as a user opens it (the camera window's
''' "Open Thermal Profiler..."). Message boxes are answered Yes (their texts kept in Messages); the
''' next other modal dialog by Dialog.
''' </summary>
Public Class ThermalRun
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Stays Nothing until the camera window is visible; OnUi and everything that goes through it
    ''' use it to reach the UI thread.
    ''' </summary>
    Public Shared Main As frmMain
    Public Shared Root As String
    ''' <summary>
    ''' Filled by AnswerDialogs under SyncLock; tests look in it for the texts the program showed.
    ''' </summary>
    Public Shared ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' A one-shot answer: AnswerDialogs takes it for the next modal form that is not a message box,
    ''' and Run clears whatever is left after each test.
    ''' </summary>
    Public Shared Dialog As Action(Of Form)
    Private Shared Answerer As System.Windows.Forms.Timer

    Public Sub Start(Root As String)
        ThermalRun.Root = Root
        ' Set by the timer once the camera window shows, so Start can go on.
        Dim started As New ManualResetEventSlim()
        Dim ui As New Thread(
            Sub()
                ' Created on the new thread, so the form belongs to the message loop that
                ' Application.Run starts on that thread.
                Dim m As New frmMain()
                ' Held in a field: a timer nothing references may be collected.
                Answerer = New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler Answerer.Tick,
                    Sub()
                        AnswerDialogs()
                        ' The Main Is Nothing check makes the signal happen only once, on the
                        ' first tick after a camera child becomes visible.
                        If Main Is Nothing AndAlso m.MdiChildren.OfType(Of frmCamera)().Any(Function(c) c.Visible) Then
                            Main = m
                            started.Set()
                        End If
                    End Sub
                Answerer.Start()
                Application.Run(m)
            End Sub)
        ' A background thread does not keep the process alive once the tests end.
        ui.IsBackground = True
        ' Windows Forms needs an STA thread, and the apartment must be set before Start.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Waits at most two minutes for the timer to find the camera window.
        started.Wait(TimeSpan.FromMinutes(2))
        ' Opens the profiler the way a user does, from the recipe tool's context menu, found by
        ' the item's text.
        OnUi(Sub() CameraProgram.Item(Main.MdiChildren.OfType(Of frmCamera)().Single().RecipeTool.ContextMenuStrip.Items, "Open Thermal Profiler").PerformClick())
        ' Profiler only finds a window that is not disposed, and the wait allows up to 60 seconds
        ' for it to show.
        WaitFor(Function() Profiler IsNot Nothing AndAlso Profiler.Visible, 60)
    End Sub

    Private Shared Sub AnswerDialogs()
        ' ToList takes a snapshot, because answering a form can close it and change OpenForms
        ' while the loop runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                SyncLock Messages
                    ' The text is read through reflection from the message box form's non-public
                    ' msgbox_text field.
                    Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                End SyncLock
                ' Setting DialogResult on a modal form closes it with that result.
                f.DialogResult = DialogResult.Yes
            ElseIf f.Modal AndAlso Dialog IsNot Nothing Then
                ' Taken and cleared before it is used, so the same answer is never given to a
                ' second dialog, nor again to this one on the next tick while it is still open.
                Dim answer As Action(Of Form) = Dialog
                Dialog = Nothing
                ' Later, so that this timer can answer the message boxes the answer brings.
                f.BeginInvoke(answer, f)
            End If
        Next
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        ' Returning Nothing gives the object an unlimited lease, so the proxy held by
        ' ThermalStation keeps working across the whole collection.
        Return Nothing
    End Function

    Public Sub Run(Body As Action)
        Try
            Body()
        Catch ex As Exception
            ' ToString keeps the exception type, its message and its stack in the text that
            ' reaches the test runner.
            Throw New Exception(ex.ToString())
        Finally
            ' What a failing test left open is closed, and its unused answer dropped.
            Dialog = Nothing
            CloseDialogs()
            ' A profile a failing test left running is stopped, so the next test starts with the
            ' profiler idle.
            If Running Then ThermalProfiler.singleton.stop()
        End Try
    End Sub

    Private Shared Sub CloseDialogs()
        ' Only modal forms are cancelled; BeginInvoke posts the change to each form's own thread,
        ' because this also runs from OnUi's timeout off the UI thread.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
            f.BeginInvoke(Sub() f.DialogResult = DialogResult.Cancel)
        Next
    End Sub

    Public Shared ReadOnly Property Profiler As frmThermalProfiler
        Get
            ' Skipping disposed forms lets a profiler opened after an Exit be found instead of the
            ' old one.
            Return Application.OpenForms.OfType(Of frmThermalProfiler)().FirstOrDefault(Function(f) Not f.IsDisposed)
        End Get
    End Property

    ''' <summary>Runs F on the UI thread; a dialog it leaves unanswered for a minute is closed and the test fails.</summary>
    Public Shared Function OnUi(Of T)(F As Func(Of T)) As T
        ' On the UI thread F runs directly: the Join below would block that thread and Invoke
        ' could never complete.
        If Not Main.InvokeRequired Then Return F()
        Dim result As T, failure As Exception = Nothing
        ' Invoke is made from a helper thread so that the caller can give up after a minute when F
        ' is stuck inside a modal dialog's own loop.
        Dim caller As New Thread(Sub()
                                     Try
                                         result = CType(Main.Invoke(F), T)
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        caller.Start()
        If Not caller.Join(TimeSpan.FromMinutes(1)) Then
            ' Cancelling the open modal dialogs lets F return on the UI thread, so the helper
            ' thread ends too.
            CloseDialogs()
            Throw New TimeoutException("A dialog was left open.")
        End If
        ' An exception from F comes back out of Invoke on the helper thread and is thrown again
        ' here on the caller's thread.
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Public Shared Sub OnUi(A As Action)
        ' The Action is wrapped in a Func, so it gets the same one-minute guard.
        OnUi(Function()
                 A()
                 Return True
             End Function)
    End Sub

    Public Shared Sub WaitFor(Done As Func(Of Boolean), Optional Seconds As Integer = 60, <Runtime.CompilerServices.CallerLineNumber> Optional Line As Integer = 0)
        Dim until As Date = Date.Now.AddSeconds(Seconds)
        ' Done is evaluated on the UI thread each time, polling every 100 ms until it holds.
        Do Until OnUi(Done)
            ' Line is filled in at each call site, so the timeout says which wait expired.
            If Date.Now > until Then Throw New TimeoutException("WaitFor at line " & Line)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The profiler's member Name (a field or property, or the result of a method called with Args), on the UI thread.</summary>
    Public Shared Function Member(Name As String, ParamArray Args() As Object) As Object
        Return OnUi(Function()
                        ' NonPublic is included so that designer fields and private handlers of
                        ' the profiler can be reached.
                        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
                        Dim field As FieldInfo = GetType(frmThermalProfiler).GetField(Name, flags)
                        ' Fields are tried before properties and properties before methods, always
                        ' on whichever profiler is open at the time of the call.
                        If field IsNot Nothing Then Return field.GetValue(Profiler)
                        Dim [property] As PropertyInfo = GetType(frmThermalProfiler).GetProperty(Name, flags)
                        If [property] IsNot Nothing Then Return [property].GetValue(Profiler)
                        ' The method is picked by name and argument count alone:
                        ' Member("Profile_DragDrop", Nothing, e) finds the two-parameter handler,
                        ' and Member("ConfigureTableColumnVisibility") the one with none.
                        Return GetType(frmThermalProfiler).GetMethods(flags).First(Function(m) m.Name = Name AndAlso m.GetParameters().Length = Args.Length).Invoke(Profiler, Args)
                    End Function)
    End Function

    ''' <summary>Clicks a menu item of the profiler as a user does, after the graph's menu opened (which sets the texts).</summary>
    Public Shared Sub Click(Item As String)
        OnUi(Sub()
                 ' The Opening handler is called directly, with no sender, to set the item texts;
                 ' after the graph was made the source, the Save item reads "Save Graph...".
                 Member("ContextMenuStrip1_Opening", Nothing, New CancelEventArgs())
                 DirectCast(Member(Item), ToolStripItem).PerformClick()
             End Sub)
    End Sub

    Public Shared ReadOnly Property Running As Boolean
        Get
            Return ThermalProfiler.singleton.IsRunning
        End Get
    End Property

    ''' <summary>Starts the loaded profile (or manual mode) through Start, its setup answered OK for TestId with every thermocouple.</summary>
    Public Shared Sub StartRun(TestId As String, Optional Start As Action = Nothing)
        ' These settings are put in place before the setup dialog opens: the test id, all four
        ' thermocouples, no control criteria, and the Disp output format.
        UserConfiguration.Singleton.Metadata.TestId = TestId
        UserConfiguration.Singleton.ActiveThermocouple.Clear()
        UserConfiguration.Singleton.ActiveThermocouple.AddRange({0, 1, 2, 3})
        UserConfiguration.Singleton.ControlCriteria = ThermalProfiler.ControlCriteria_t.NONE
        UserConfiguration.Singleton.ProfileOutputFileFormat = Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.Disp
        Dialog = Sub(f)
                     ' Outputs go to Root joined with the test id, which is the folder the tests
                     ' later look in for the output profile and the .akx_disp files.
                     DirectCast(f, frmProfileSetup).AutosaveSettings.OutputPathTemplate = Path.Combine(Root, TestId)
                     CameraProgram.Press(f, "OK")
                 End Sub
        ' With no Start, the graph menu's Start/Stop item starts the run; manual mode passes its
        ' panel's Start button instead, pressed on the UI thread.
        If Start Is Nothing Then Click("StartStopToolStripMenuItem") Else OnUi(Start)
        ' Waiting for Running also means the setup dialog has already taken Dialog and been
        ' answered.
        WaitFor(Function() Running)
    End Sub

    ''' <summary>Resumes the profile each time it pauses (after each acquisition) until it ends.</summary>
    Public Shared Sub ResumeUntilDone()
        Do While Running
            ' Each acquisition pauses the run; Resume is clicked through the graph menu, and the
            ' state is polled every 200 ms until the run ends.
            If ThermalProfiler.singleton.state = ThermalProfiler.State_t.PAUSED Then Click("PauseResumeToolStripMenuItem")
            Thread.Sleep(200)
        Loop
        ' Even after the profile has ended, the assertions wait until the recipe processor is
        ' idle.
        WaitFor(Function() RecipeProcessor.singleton.Idle)
    End Sub

    Public Shared ReadOnly Property Oven As SimulatedTemperatureController
        Get
            ' DirectCast throws unless the station's temperature controller driver is the
            ' simulated one.
            Return DirectCast(DriverMgr.singleton.drv_temperature_controller, SimulatedTemperatureController)
        End Get
    End Property

    ''' <summary>Answers a file dialog with Filename, once it has drawn its folder (Mono's dialog hangs on a Save while it makes the thumbnails of its images).</summary>
    Public Shared Function SaveAs(Filename As String) As Action(Of Form)
        Return Sub(f)
                   ' The filename box is found as the combo box with the editable DropDown style.
                   CameraProgram.Find(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Filename
                   ' A second timer on the dialog's thread presses Save 1.5 s later; it disposes
                   ' itself on its first tick, so it fires only once.
                   Dim later As New System.Windows.Forms.Timer With {.Interval = 1500}
                   AddHandler later.Tick, Sub()
                                              later.Dispose()
                                              CameraProgram.Find(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
                                          End Sub
                   later.Start()
               End Sub
    End Function

    Public Shared Sub SetSourceControl(Menu As ContextMenuStrip, Source As Control)
        ' The control a user right-clicked (Mono sets it only for a control's own ContextMenuStrip).
        GetType(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Menu, {Source})
    End Sub

    Public Shared Function Grid() As DataGridView
        ' Grid, Tabs and Pane all read through Member, and so run on the UI thread.
        Return DirectCast(Member("mDataGridView"), DataGridView)
    End Function

    Public Shared Function Tabs() As TabControl
        Return DirectCast(Member("TabControl1"), TabControl)
    End Function

    Public Shared Function Pane() As GraphPane
        Return DirectCast(Member("ZedGraphControl1"), ZedGraphControl).GraphPane
    End Function
End Class

''' <summary>
''' xUnit creates one ThermalStation before the first test of the collection and gives it to every
''' class in it; parallelization is off so no two tests drive the profiler at once.
''' </summary>
<CollectionDefinition("Thermal station", DisableParallelization:=True)>
Public Class ThermalStationCollection
    Implements ICollectionFixture(Of ThermalStation)
End Class

''' <summary>The thermal profiler's jobs, each through the profiler's own menus, labels and dialogs.</summary>
<Collection("Thermal station")>
Public Class ThermalProfilerTests
    Private ReadOnly Station As ThermalStation

    Public Sub New(Station As ThermalStation)
        Me.Station = Station
    End Sub

    <Fact>
    Public Sub T1_OpensWithTheSampleProfileGraphTableAndTabs()
        ' Each test hands a Shared scenario to the station, where it runs in the station's domain
        ' with ThermalRun's helpers.
        Station.Run(AddressOf Opens)
    End Sub

    Public Shared Sub Opens()
        Dim sample As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Velmerel", "Thermal Profiler", "Profiles", "Sample.akx_profile")
        ' The sample profile from the user's documents has two acquisition steps.
        Assert.Equal(2, New InputProfile(sample).AcquisitionSteps().Count)
        ThermalRun.OnUi(Sub()
                            Assert.IsType(Of ZedGraphControl)(ThermalRun.Member("ZedGraphControl1"))
                            ' The layout panel holds either the graph or a label whose text ends
                            ' with "profile in memory.".
                            Assert.Contains(DirectCast(ThermalRun.Member("TableLayoutPanel1"), Control).Controls.Cast(Of Control)(), Function(c) TypeOf c Is ZedGraphControl OrElse c.Text.EndsWith("profile in memory."))
                            ' Only the thermocouple columns carry an Integer Tag; there are four,
                            ' one for each of the thermocouples in Engine.xml.
                            Assert.Equal({"colTC1", "colTC2", "colTC3", "colTC4"}, ThermalRun.Grid().Columns.Cast(Of DataGridViewColumn)().Where(Function(c) TypeOf c.Tag Is Integer).Select(Function(c) c.Name))
                            ' The result tabs' viewers get the tab menu (Save Image...).
                            Assert.NotNull(DirectCast(ThermalRun.Member("DisplacementDisplay"), Control).ContextMenuStrip)
                        End Sub)
    End Sub

    <Fact>
    Public Sub T2_DroppedProfileFillsTheGraphAndTable()
        Station.Run(AddressOf DropProfile)
    End Sub

    Public Shared Sub DropProfile()
        Dim file As String = Path.Combine(ThermalRun.Root, "Run.akx_profile")
        ' The handler is called directly with a FileDrop holding one path and no sender.
        Dim drop = Sub(f As String) ThermalRun.Member("Profile_DragDrop", Nothing, New DragEventArgs(New DataObject(DataFormats.FileDrop, {f}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        ' Dropping Gratings.xml is refused, and the message box this brings up is answered by the
        ' timer and recorded in Messages.
        drop(Path.Combine(ThermalRun.Root, "Gratings.xml"))
        ThermalRun.WaitFor(Function() ThermalRun.Messages.Contains("Drag and Drop only supports a single akx_profile file."))
        drop(file)
        ' 11 rows: one for each second from 0 to 10 s of Run.akx_profile.
        ThermalRun.WaitFor(Function() ThermalRun.Grid().Rows.Count = 11)
        ThermalRun.OnUi(Sub()
                            Assert.Equal("Input Profile: Run", ThermalRun.Pane().Title.Text)
                            Assert.Equal(11, ThermalRun.Pane().CurveList("Desired Profile").NPts)
                            Assert.Equal(2, ThermalRun.Pane().CurveList("Temperature").NPts)
                            ' Row 4 is 4 s, step 2 at 2 s a step, where the first SET_TEMPERATURE
                            ' action falls.
                            Assert.Equal("SET_TEMPERATURE 30 °C", ThermalRun.Grid().Rows(4).Cells("colCommand").Value)
                        End Sub)
        ' Loading a file records its folder as the last open path and the file itself as the first
        ' recent profile.
        Assert.Equal(ThermalRun.Root, UserConfiguration.Singleton.OpenProfilePath)
        Assert.Equal(file, UserConfiguration.Singleton.RecentProfile(0))
    End Sub

    <Fact>
    Public Sub T3_StartRunsTheProfileAcquiresAtEachSetTemperatureAndExportsAtItsEnd()
        Station.Run(AddressOf ProfileRun)
    End Sub

    ''' <summary>Runs Run.akx_profile (2 s steps run as 11 steps of 1 s, acquisitions at 4 and 10 s), resuming after each acquisition.</summary>
    Public Shared Sub RunProfile(TestId As String, Optional Paused As Action = Nothing)
        ' The profile is loaded on the UI thread each time, so a run does not depend on what an
        ' earlier test left loaded.
        ThermalRun.OnUi(Function() ThermalRun.Profiler.LoadProfile(Path.Combine(ThermalRun.Root, "Run.akx_profile")))
        ThermalRun.StartRun(TestId)
        ' The first acquisition pauses the run; Paused, when given, runs while it is still paused.
        ThermalRun.WaitFor(Function() ThermalProfiler.singleton.state = ThermalProfiler.State_t.PAUSED)
        If Paused IsNot Nothing Then Paused()
        ThermalRun.ResumeUntilDone()
    End Sub

    Public Shared Sub ProfileRun()
        RunProfile("T3", Sub()
                             ' The first acquisition pauses the profile: the setpoint is held until Resume.
                             Dim held As Single = ThermalRun.Oven.setpoint
                             Thread.Sleep(1500)
                             ' 30 °C is the value of the step-2 SET_TEMPERATURE action, and the
                             ' state is still PAUSED 1.5 s later.
                             Assert.Equal(30.0F, held)
                             Assert.Equal(ThermalProfiler.State_t.PAUSED, ThermalProfiler.singleton.state)
                         End Sub)
        Dim folder As String = Path.Combine(ThermalRun.Root, "T3")
        ' The image of the output profile is the file awaited before the other outputs are
        ' checked.
        ThermalRun.WaitFor(Function() File.Exists(Path.Combine(folder, "T3 Output Profile.png")))
        ' 12 lines, one more than the 11 steps.
        Assert.Equal(12, File.ReadAllLines(Path.Combine(folder, "T3 Output Profile.txt")).Length)
        ' One .akx_disp file for each of the two acquisitions.
        Assert.Equal(2, Directory.GetFiles(folder, "*.akx_disp").Length)
        Assert.Contains("Profile complete.", ThermalRun.Messages)
        ThermalRun.OnUi(Sub()
                            Assert.Equal(2, ThermalRun.Tabs().TabCount)
                            ' The acquisition's tab, its graph marker and its displacement.
                            Assert.Equal(ThermalRun.Pane().CurveList("Temperature").Points(1).X & " sec  (30 °C)", ThermalRun.Tabs().TabPages(1).Text)
                            Assert.NotNull(ThermalRun.Member("DisplacementDisplay").Image)
                            ' Row 10 is the last second of the profile, where the second
                            ' acquisition took place.
                            Assert.NotNull(ThermalRun.Grid().Rows(10).Cells("colTC1").Value)
                            ' The first acquisition's tab, selected again, shows its own displacement.
                            ThermalRun.Member("DisplacementDisplay").Image = Nothing
                            ThermalRun.Tabs().SelectedIndex = 0
                            Assert.NotNull(ThermalRun.Member("DisplacementDisplay").Image)
                        End Sub)
    End Sub

    <Fact>
    Public Sub T4_ManualModeHoldsTheSetpointAcquiresNowAndAtTheSetpoint()
        Station.Run(AddressOf ManualMode)
    End Sub

    Public Shared Sub ManualMode()
        Dim panel As Panel = DirectCast(ThermalRun.Member("myManualProfileControls"), ManualProfileControls).Panel
        Dim press = Sub(text As String) ThermalRun.OnUi(Sub() CameraProgram.Press(panel, text))
        ' The menu item switches manual mode on; the same click at the end switches it off again
        ' for the tests that follow.
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("tsmiManualMode"), ToolStripItem).PerformClick())
        ' The manual panel has a single NumericUpDown, and its value of 60 is the setpoint.
        ThermalRun.OnUi(Sub() CameraProgram.Find(Of NumericUpDown)(panel).Single().Value = 60)
        ' A 1 °C error band; the wait below for the oven to come within 0.5 °C of 60 lands inside
        ' it.
        UserConfiguration.Singleton.ErrorBand = New Single_w_temperature(1, units.temperature.celsius)
        ThermalRun.StartRun("T4", Sub() CameraProgram.Press(panel, "Start"))
        ' The setpoint must reach the simulated oven within 10 seconds of the start.
        ThermalRun.WaitFor(Function() ThermalRun.Oven.setpoint = 60.0F, 10)
        ' Queued and cancelled while heating: the oven reaches the setpoint with only the acquisition asked for now.
        press("Acquire at Setpoint")
        press("Cancel Acquisition at Setpoint")
        press("Acquire Now")
        ' Acquire Now alone makes the first tab.
        ThermalRun.WaitFor(Function() ThermalRun.Tabs().TabCount = 1)
        ThermalRun.WaitFor(Function() Math.Abs(ThermalRun.Oven.temperatures()(0) - 60) < 0.5)
        ' Two seconds after the oven reaches 60 °C there is still only one tab, so the cancelled
        ' acquisition at setpoint never ran.
        Thread.Sleep(2000)
        Assert.Equal(1, ThermalRun.OnUi(Function() ThermalRun.Tabs().TabCount))
        ' Asked again while at the setpoint, the acquisition runs at once and makes the second
        ' tab.
        press("Acquire at Setpoint")
        ThermalRun.WaitFor(Function() ThermalRun.Tabs().TabCount = 2)
        press("Stop")
        ' Stop ends the run, and the wait covers the recipe processor's work as well before the
        ' files are checked.
        ThermalRun.WaitFor(Function() Not ThermalRun.Running AndAlso RecipeProcessor.singleton.Idle)
        ThermalRun.WaitFor(Function() File.Exists(Path.Combine(ThermalRun.Root, "T4", "T4 Output Profile.txt")))
        ' Two .akx_disp files, one from each acquisition.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(ThermalRun.Root, "T4"), "*.akx_disp").Length)
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("tsmiManualMode"), ToolStripItem).PerformClick())
    End Sub

    <Fact>
    Public Sub T5_RenamedThermocoupleKeepsItsColumnCurveAndDriverName()
        Station.Run(AddressOf Rename)
    End Sub

    Public Shared Sub Rename()
        ' The item's Tag picks the thermocouple: Tag 2 is the one at index 1 of tc_names, with
        ' curve Tag 2 and the column renamed to colEdge.
        Dim renameTo = Sub(name As String)
                           ThermalRun.Dialog = Sub(f)
                                                   DirectCast(f, frmThermocoupleNameDialog).ThermocoupleName = name
                                                   CameraProgram.Press(f, "OK")
                                                   ' When OK is refused, for example for a name already
                                                   ' in use, the dialog stays open and Cancel closes
                                                   ' it; the refusal's message box is answered by the
                                                   ' timer.
                                                   If f.Visible Then CameraProgram.Press(f, "Cancel")
                                               End Sub
                           ThermalRun.OnUi(Sub()
                                               DirectCast(ThermalRun.Member("tsmiRenameThermocouple"), ToolStripItem).Tag = 2
                                               ThermalRun.Member("tsmiRenameThermocouple_Click", Nothing, EventArgs.Empty)
                                           End Sub)
                       End Sub
        ' TC1 is already another thermocouple's name, so the rename is refused.
        renameTo("TC1")
        Assert.Contains("Another thermocouple is already named 'TC1'.", ThermalRun.Messages)
        renameTo("Edge")
        Try
            ' The new name reaches the simulated oven's own list of names.
            Assert.Equal("Edge", ThermalRun.Oven.tc_names(1))
            ThermalRun.OnUi(Sub()
                                Assert.Equal("Edge", ThermalRun.Grid().Columns("colEdge").HeaderText)
                                Assert.Equal("Edge", ThermalRun.Pane().CurveList.Single(Function(c) Equals(c.Tag, 2)).Label.Text)
                                ' The column is found by its new name: an inactive thermocouple's column is hidden.
                                UserConfiguration.Singleton.ActiveThermocouple.Remove(1)
                                ThermalRun.Member("ConfigureTableColumnVisibility")
                                Assert.False(ThermalRun.Grid().Columns("colEdge").Visible)
                                ' Hide All hides the info columns, such as Delta T, and keeps
                                ' their header texts in the user configuration.
                                ThermalRun.Member("tsmiHideAllInfoColumns_Click", Nothing, EventArgs.Empty)
                                Assert.False(ThermalRun.Grid().Columns("colDeltaT").Visible)
                                Assert.Contains("Delta T", UserConfiguration.Singleton.ProfileTableHiddenColumns)
                                ThermalRun.Member("tsmiShowAllInfoColumns_Click", Nothing, EventArgs.Empty)
                                Assert.True(ThermalRun.Grid().Columns("colDeltaT").Visible)
                            End Sub)
            Dim shown As New List(Of String)
            ThermalRun.Dialog = Sub(f)
                                    ' The thermocouple monitor lists every thermocouple by name in
                                    ' its one ListView, and the answer closes it afterwards.
                                    shown.AddRange(CameraProgram.Find(Of ListView)(f).Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                                    CameraProgram.Press(f, "Close")
                                End Sub
            ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("ThermocoupleMonitorToolStripMenuItem"), ToolStripItem).PerformClick())
            Assert.Contains("Edge", shown)
        Finally
            ' TC2 puts back the name the colTC2 column had, whether or not the assertions passed,
            ' so later tests find the usual columns.
            renameTo("TC2")
        End Try
    End Sub

    <Fact>
    Public Sub T6_GraphTableSummaryLegendAutoScrollAndGaugeTable()
        Station.Run(AddressOf GraphAndTable)
    End Sub

    Public Shared Sub GraphAndTable()
        Dim last As OutputProfile = DirectCast(ThermalRun.Member("myOutputProfile"), OutputProfile)
        ' The run from T3 is reused when it was of Run.akx_profile, otherwise T6 makes its own, so
        ' T6 passes alone or after T3.
        If last Is Nothing OrElse Not last.Input.SourceFilename.EndsWith("Run.akx_profile") Then RunProfile("T6")
        Dim menu As ContextMenuStrip = DirectCast(ThermalRun.Member("ContextMenuStrip1"), ContextMenuStrip)
        ' With the graph as the menu's source, Save writes the graph as an image.
        ThermalRun.OnUi(Sub() ThermalRun.SetSourceControl(menu, DirectCast(ThermalRun.Member("ZedGraphControl1"), Control)))
        ThermalRun.Dialog = ThermalRun.SaveAs(Path.Combine(ThermalRun.Root, "graph.png"))
        ThermalRun.Click("SaveToolStripMenuItem")
        Assert.Equal(ThermalRun.OnUi(Function() DirectCast(ThermalRun.Member("SaveToolStripMenuItem"), ToolStripItem).Text), "Save Graph...")
        ' The image is disposed at the end of the Using, so the file is not left locked.
        Using image As Image = Image.FromFile(Path.Combine(ThermalRun.Root, "graph.png"))
            Assert.True(image.Width > 100)
        End Using
        ' With the grid as the source, Save writes the table as text, headed by its column names.
        ThermalRun.OnUi(Sub() ThermalRun.SetSourceControl(menu, ThermalRun.Grid()))
        ThermalRun.Dialog = ThermalRun.SaveAs(Path.Combine(ThermalRun.Root, "table.txt"))
        ThermalRun.Click("SaveToolStripMenuItem")
        Assert.StartsWith("Step" & vbTab & "Time (s)", File.ReadAllLines(Path.Combine(ThermalRun.Root, "table.txt"))(0))
        ' The export view takes its active thermocouples from the user configuration.
        Assert.Equal(UserConfiguration.Singleton.ActiveThermocouple, DirectCast(ThermalRun.Member("ExportProfileView"), OutputProfileExportView).TCDeltaT.ActiveThermocouples)

        ThermalRun.OnUi(Sub() ThermalRun.SetSourceControl(menu, ThermalRun.Grid()))
        Dim scroll As Boolean = UserConfiguration.Singleton.ProfileTableAutoScroll
        ThermalRun.Click("AutoScrollToolStripMenuItem")
        ' Each click turns the stored auto scroll setting over.
        Assert.Equal(Not scroll, UserConfiguration.Singleton.ProfileTableAutoScroll)
        ThermalRun.OnUi(Sub() ThermalRun.SetSourceControl(menu, DirectCast(ThermalRun.Member("ZedGraphControl1"), Control)))
        ThermalRun.Click("ShowLegendToolStripMenuItem")
        Assert.False(ThermalRun.OnUi(Function() ThermalRun.Pane().Legend.IsVisible))
        ' A second click shows the legend again, as the later tests expect.
        ThermalRun.Click("ShowLegendToolStripMenuItem")

        Dim summary As String = Nothing
        ThermalRun.Dialog = Sub(f)
                                ' The summary dialog shows its text in a single TextBox.
                                summary = CameraProgram.Find(Of TextBox)(f).Single().Text
                                CameraProgram.Press(f, "OK")
                            End Sub
        ThermalRun.Click("SummaryToolStripMenuItem")
        Assert.Contains("Acquisitions: 2", summary)
        ' Two acquisitions and 11 steps, as Run.akx_profile gives.
        Assert.Contains("Steps recorded: 11", summary)

        ' The profile's gauge: its final value and grade, the table's menu.
        Dim gauges As DataGridView = DirectCast(ThermalRun.Member("dgvProfileGauges"), DataGridView)
        ThermalRun.OnUi(Sub()
                            Assert.Equal(1, gauges.RowCount)
                            Assert.Equal("Pass", gauges.Rows(0).Cells("colGaugeResult").Value)
                            ' The gauge passes: its maximum, near the 30 °C setpoint, stays under
                            ' the limit of 100.
                            Assert.InRange(CSng(gauges.Rows(0).Cells("colGaugeValue").Value), 29.0F, 31.0F)
                            DirectCast(ThermalRun.Member("tsmiHideProfileGaugesTable"), ToolStripItem).PerformClick()
                            Assert.True(DirectCast(ThermalRun.Member("mSplcDataGridViews"), SplitContainer).Panel2Collapsed)
                        End Sub)
        ' Shown again through Click, so the Opening handler runs first.
        ThermalRun.Click("tsmiShowProfileGaugesTable")
        Assert.False(ThermalRun.OnUi(Function() DirectCast(ThermalRun.Member("mSplcDataGridViews"), SplitContainer).Panel2Collapsed))
        ThermalRun.Dialog = ThermalRun.SaveAs(Path.Combine(ThermalRun.Root, "gauges.txt"))
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("tsmiSaveProfileGaugesTable"), ToolStripItem).PerformClick())
        ' The saved file has one more line than the table's single row.
        Assert.Equal(2, File.ReadAllLines(Path.Combine(ThermalRun.Root, "gauges.txt")).Length)
        ' A step's row updated below the rows shown is brought into view only with Auto Scroll on.
        ThermalRun.OnUi(Function() ThermalRun.Profiler.LoadProfile(Path.Combine(ThermalRun.Root, "Long.akx_profile")))
        ' The setting is turned over after each index, so one of the two rows is tried with auto
        ' scroll on and the other with it off; after two clicks it is back as it was.
        For Each index As Integer In {200, 400}
            Dim autoScroll As Boolean = UserConfiguration.Singleton.ProfileTableAutoScroll
            ThermalRun.OnUi(Sub() ThermalRun.Profiler.UpdateTable(index, ThermalRun.Grid().Rows(index), False))
            ' Half a second is allowed for the grid to scroll before Displayed is read.
            Thread.Sleep(500)
            Assert.Equal(autoScroll, ThermalRun.OnUi(Function() ThermalRun.Grid().Rows(index).Displayed))
            ThermalRun.Click("AutoScrollToolStripMenuItem")
        Next
    End Sub

    <Fact>
    Public Sub T7_ErrorBandPowerLimitOvenParametersAndExhaustReachTheController()
        Station.Run(AddressOf ControllerSettings)
    End Sub

    Public Shared Sub ControllerSettings()
        ' Builds an answer for a dialog with a single NumericUpDown: set the value, then OK.
        Dim number = Function(value As Decimal) As Action(Of Form)
                         Return Sub(f)
                                    CameraProgram.Find(Of NumericUpDown)(f).Single().Value = value
                                    CameraProgram.Press(f, "OK")
                                End Sub
                     End Function
        ThermalRun.Dialog = number(3)
        ' The handler opens its dialog modally inside OnUi, where the timer gives it the answer.
        ThermalRun.Member("tsslErrorBand_Click", Nothing, EventArgs.Empty)
        ' The error band of 3 reaches the profiler's ERROR_BAND property and the status text.
        Assert.Equal(3.0F, DirectCast(ThermalProfiler.singleton.properties(ThermalProfiler.PropertyName.ERROR_BAND).val_obj, Single_w_temperature).val)
        Assert.Equal("Error Band: 3 °C", ThermalRun.OnUi(Function() DirectCast(ThermalRun.Member("tsslErrorBand"), ToolStripItem).Text))

        ThermalRun.Dialog = number(70)
        ThermalRun.Member("tsslPowerOutputLimit_Click", Nothing, EventArgs.Empty)
        ' The power limit of 70 reaches the simulated oven.
        Assert.Equal(70, ThermalRun.Oven.OutputLimit)
        Assert.Equal("Power Output Limit: 70%", ThermalRun.OnUi(Function() DirectCast(ThermalRun.Member("tsslPowerOutputLimit"), ToolStripItem).Text))

        ThermalRun.Dialog = Sub(f)
                                DirectCast(f, OvenParametersDialog).OvenParameters.OvenPerformance = frmThermalProfiler.AXP2OvenPerformanceValue.TopBottomUniformity
                                CameraProgram.Press(f, "OK")
                            End Sub
        ThermalRun.Member("LaunchOvenParametersDialog")
        ' The chosen performance shows on the oven as a bottom inner heater maximum power of 0,
        ' and it is kept in the user configuration.
        Assert.Equal(0, CInt(ThermalRun.Oven.global_properties(ITemperatureController.PropertyName.BottomInnerHeaterMaxPower).val_obj))
        Assert.Equal(frmThermalProfiler.AXP2OvenPerformanceValue.TopBottomUniformity, UserConfiguration.Singleton.OvenPerformance)

        Dim cooling As frmCoolingControl = DirectCast(ThermalRun.Member("mfrmCoolingControl"), frmCoolingControl)
        ThermalRun.OnUi(Sub()
                            ' The cooling control is a form held by the profiler and is not modal,
                            ' so it is filled in and applied within the same UI call rather than
                            ' through Dialog.
                            ThermalRun.Member("tsslExhaustPower_Click", Nothing, EventArgs.Empty)
                            Assert.True(cooling.Visible)
                            cooling.ExhaustPower = 55
                            CameraProgram.Press(cooling, "Apply")
                        End Sub)
        Assert.Equal(55, ThermalRun.Oven.exhaust_power)
        Assert.Equal("Exhaust Power: 55%", ThermalRun.OnUi(Function() DirectCast(ThermalRun.Member("tsslExhaustPower"), ToolStripItem).Text))
    End Sub

    <Fact>
    Public Sub T8_ThermalSourceSwitchIsRefusedWithoutTheLicenceAndChosenBehindIt()
        Station.Run(AddressOf ThermalSource)
    End Sub

    Public Shared Sub ThermalSource()
        ' Without the licence the click only shows a message, and the thermal source stays
        ' Radiant.
        ThermalRun.Member("tsslThermalSource_Click", Nothing, EventArgs.Empty)
        Assert.Contains("A license is required to run the Sub Room module.", ThermalRun.Messages)
        Assert.Equal(AnalysisEngine.ThermalSource_t.Radiant, Globals.Singleton.ThermalSource)
        ' Behind the check: the source chosen in frmThermalSource (its convective choice locked without the licence).
        Dim locked As Boolean
        ThermalRun.Dialog = Sub(f)
                                Dim source As frmThermalSource = DirectCast(f, frmThermalSource)
                                locked = Not source.ConvectiveEnabled
                                source.ThermalSource = AnalysisEngine.ThermalSource_t.Convective
                                CameraProgram.Press(f, "OK")
                            End Sub
        ' LaunchThermalSourceDialog's result is the source that was picked, returned through
        ' Member.
        Assert.Equal(AnalysisEngine.ThermalSource_t.Convective, ThermalRun.Member("LaunchThermalSourceDialog"))
        Assert.True(locked)
        ThermalRun.Dialog = Sub(f) CameraProgram.Press(f, "Cancel")
        ' Cancel returns NONE.
        Assert.Equal(AnalysisEngine.ThermalSource_t.NONE, ThermalRun.Member("LaunchThermalSourceDialog"))
    End Sub

    <Fact>
    Public Sub T9_UnresponsiveThermocoupleWarningContinuesClearsOrStopsTheProfile()
        Station.Run(AddressOf UnresponsiveThermocouple)
    End Sub

    Public Shared Sub UnresponsiveThermocouple()
        ' The long profile keeps the run going while the warnings are raised and answered.
        ThermalRun.OnUi(Function() ThermalRun.Profiler.LoadProfile(Path.Combine(ThermalRun.Root, "Long.akx_profile")))
        ThermalRun.StartRun("T9")
        ' Each simulated change runs on a thread of its own, so the test goes straight back to
        ' waiting.
        Dim fail = Sub(index As Integer, failed As Boolean) Call New Thread(Sub() ThermalRun.Oven.SimulateUnresponsiveThermocouple(index, failed)).Start()
        Dim open = Function() Application.OpenForms.OfType(Of frmUnresponsiveThermocoupleWarningDialog)().Any(Function(f) f.Visible)
        Dim countdown As String = Nothing
        ThermalRun.Dialog = Sub(f)
                                ' The warning's one label holds the countdown text, which is kept
                                ' before Continue is pressed.
                                countdown = CameraProgram.Find(Of System.Windows.Forms.Label)(f).Single().Text
                                CameraProgram.Press(f, "Continue")
                            End Sub
        fail(1, True)
        ' The wait also needs the oven's message queue empty.
        ThermalRun.WaitFor(Function() countdown IsNot Nothing AndAlso ThermalRun.Oven.Messages.Count = 0)
        Assert.Contains("within the next 25 seconds", countdown)
        ' A warning that clears (the thermocouples respond again) continues the profile.
        ThermalRun.Dialog = Sub(f)
                            End Sub
        fail(2, True)
        ThermalRun.WaitFor(open)
        ' Once both thermocouples respond again, the unanswered warning closes by itself.
        fail(1, False)
        fail(2, False)
        ThermalRun.WaitFor(Function() Not open())
        Assert.True(ThermalRun.Running)
        ' Stop on the third warning ends the run.
        ThermalRun.Dialog = Sub(f) CameraProgram.Press(f, "Stop")
        fail(3, True)
        ThermalRun.WaitFor(Function() Not ThermalRun.Running)
        ' The thermocouple is brought back, so later runs start with all four responding.
        fail(3, False)
    End Sub

    <Fact>
    Public Sub T10_T11_ClosingIsRefusedWhileRunningAndExitCleansUpAboutManualAndOptions()
        Station.Run(AddressOf CloseAndHelp)
    End Sub

    Public Shared Sub CloseAndHelp()
        Dim about As String = Nothing
        ThermalRun.Dialog = Sub(f)
                                ' The About dialog is an IfrmSplash, and its Application text
                                ' names the program.
                                about = DirectCast(f, IfrmSplash).Application
                                f.Close()
                            End Sub
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("AboutToolStripMenuItem"), ToolStripItem).PerformClick())
        Assert.Equal("Thermal Profiler", about)
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("UserManualToolStripMenuItem"), ToolStripItem).PerformClick())
        Assert.Contains("User Manual PDF document not found.", ThermalRun.Messages)
        ThermalRun.Dialog = Sub(f)
                                ' PropertySet(0) finds the setting by the property's name and sets
                                ' the offset to 4.
                                DirectCast(f, frmProperties).PropertySet(0)(ITemperatureController.PropertyName.TopHeaterSetpointOffset.ToString()).set(4.0F)
                                CameraProgram.Press(f, "OK")
                            End Sub
        ThermalRun.Member("LaunchOptionsDialog")
        ' The offset reaches the simulated oven's global properties.
        Assert.Equal(4.0F, CSng(ThermalRun.Oven.global_properties(ITemperatureController.PropertyName.TopHeaterSetpointOffset).val_obj))

        ' ResizeEnd keeps the cooling control inside the window.
        Dim cooling As frmCoolingControl = DirectCast(ThermalRun.Member("mfrmCoolingControl"), frmCoolingControl)
        ThermalRun.OnUi(Sub()
                            cooling.Location = New Point(-300, -300)
                            ' OnResizeEnd is non-public on Form, so it is called through
                            ' reflection; the cooling control, moved to -300,-300, comes back to
                            ' 0,0.
                            GetType(Form).GetMethod("OnResizeEnd", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ThermalRun.Profiler, {EventArgs.Empty})
                            Assert.Equal(New Point(0, 0), cooling.Location)
                        End Sub)

        ThermalRun.OnUi(Function() ThermalRun.Profiler.LoadProfile(Path.Combine(ThermalRun.Root, "Long.akx_profile")))
        ' A running profile is what makes Close refuse.
        ThermalRun.StartRun("T10")
        Dim refusal As String = Nothing
        ThermalRun.Dialog = Sub(f)
                                refusal = CameraProgram.Find(Of System.Windows.Forms.Label)(f).Single().Text
                                CameraProgram.Press(f, "OK")
                            End Sub
        ' The window is kept, so the test can check later that the same form was refused and then
        ' disposed.
        Dim profiler As frmThermalProfiler = ThermalRun.Profiler
        ' The refusal dialog's one label holds the text, which is kept before OK is pressed.
        ThermalRun.OnUi(Sub() profiler.Close())
        Assert.StartsWith("The Thermal Profiler cannot be closed", refusal)
        Assert.False(profiler.IsDisposed)
        ' The run is stopped through the profiler singleton, and the wait covers the recipe
        ' processor too.
        ThermalProfiler.singleton.stop()
        ThermalRun.WaitFor(Function() ThermalProfiler.singleton.state = ThermalProfiler.State_t.IDLE AndAlso RecipeProcessor.singleton.Idle)
        ' Stopped before its first acquisition: its output profile is in its output folder.
        Assert.True(File.Exists(Path.Combine(ThermalRun.Root, "T10", "T10 Output Profile.txt")))

        ' File > Exit closes it; CleanUp hands the shared live view back, and the main window opens a new profiler.
        ThermalRun.OnUi(Sub() DirectCast(ThermalRun.Member("ExitToolStripMenuItem"), ToolStripItem).PerformClick())
        ThermalRun.WaitFor(Function() profiler.IsDisposed)
        ' The shared ROI viewer outlives the profiler that was just disposed.
        Assert.False(DirectCast(Globals.Singleton.ROIViewer, Control).IsDisposed)
        ThermalRun.OnUi(Function() ThermalRun.Main.ShowThermalControlWindow())
        ' The window found must be a new, visible profiler, not the disposed one.
        ThermalRun.WaitFor(Function() ThermalRun.Profiler IsNot Nothing AndAlso ThermalRun.Profiler IsNot profiler AndAlso ThermalRun.Profiler.Visible)
    End Sub

End Class
