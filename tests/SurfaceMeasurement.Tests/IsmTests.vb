Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports Velmerel.StudioControls

''' <summary>
''' The ISM station in a process of its own: started as My.Application does, every message
''' box answered OK, Started run once the camera window shows.
''' </summary>
Public Module IsmRun

    ''' <summary>
    ''' Caption of every message box answered, read by the Local steps to detect load errors.
    ''' </summary>
    Public ReadOnly Captions As New List(Of String)

    Private Sub Run(Started As Action(Of frmMain))
        Dim main As New frmMain()
        Dim shown As Boolean
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    Captions.Add(box.Text)
                    ' Setting DialogResult closes the modal box as OK.
                    box.DialogResult = DialogResult.OK
                Next
                If Not shown AndAlso main.MdiChildren.OfType(Of frmCamera)().Any(Function(c) c.Visible) Then
                    shown = True
                    ' Started runs once, after this tick, when the camera window first shows.
                    main.BeginInvoke(Started, main)
                End If
            End Sub
        timer.Start()
        Application.Run(main)
    End Sub

    Private Function Controls(Parent As Control) As IEnumerable(Of Control)
        ' Depth first: each control is followed by all of its descendants.
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Private Function Clickable(Parent As Control, Text As String) As Button
        ' Matches the button's name as well, so the wafer-failed dialog's buttons are found by
        ' "ReviewResults" and "ContinueFail".
        Return Controls(Parent).OfType(Of Button)().First(Function(b) b.Text = Text OrElse b.Name = Text)
    End Function

    Private Sub MenuClick(Main As frmMain, Text As String)
        Main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "&Window").DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = Text).PerformClick()
    End Sub

    Private Sub WaitFor(Condition As Func(Of Boolean))
        ' Returns after 20 seconds even if the condition never held. Callers check again; for
        ' example the external camera step writes "no frame".
        Dim deadline As Date = Now.AddSeconds(20)
        Do Until Condition() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' A host run on the port Args(0): the Remote Network Connection window connects; a failed wafer is
    ''' answered Review Results, then a click on wafer section 2 and Continue, then Continue - Fail.
    ''' Each IsmMeasurementsCompleted writes the regions of the ISM results with their summary to the
    ''' file Args(1), the section click the tab shown; the program ends when the host disconnects.
    ''' </summary>
    Public Sub Remote(Args As String())
        ' Set before Run creates the main window, so the listener starts on the port the host
        ' connects to.
        Environment.SetEnvironmentVariable("VELMEREL_LISTENER_PORT", Args(0))
        Run(Sub(main)
                AddHandler main.MdiChildren.OfType(Of frmCamera)().Single().IsmMeasurementsCompleted,
                    Sub(s) File.AppendAllText(Args(1), String.Join(",", Globals.Singleton.IsmRecipeResults.Select(Function(r) r.Children(0).Name & " " & r.GaugeResultSummary.ToString())) & vbLf)
                MenuClick(main, "Remote Network Connection")
                Clickable(main.MdiChildren.OfType(Of frmRemoteNetworkConnection)().Single(), "Connect").PerformClick()
                Dim connected As Boolean, failures As Integer
                Dim watch As New Timer With {.Interval = 200}
                AddHandler watch.Tick,
                    Sub()
                        ' A dialog whose DialogResult is still None has not been answered yet, so
                        ' each failed-wafer dialog is clicked once.
                        Dim dialog = Application.OpenForms.OfType(Of IsmDialogs.WaferFailedDialog)().FirstOrDefault(Function(d) d.Visible AndAlso d.DialogResult = DialogResult.None)
                        If dialog IsNot Nothing Then
                            failures += 1
                            ' The first failure opens the results review. Any later failure is
                            ' answered Continue - Fail.
                            Clickable(dialog, If(failures = 1, "ReviewResults", "ContinueFail")).PerformClick()
                        ElseIf Controls(main).Any(Function(c) c.Text = "Continue" AndAlso c.Visible) Then
                            Dim indicator As WaferIndicator = Controls(main).OfType(Of WaferIndicator)().Single()
                            ' A left click at three quarters of the width and a quarter of the
                            ' height. The test expects this to select section 2.
                            indicator.GetType().GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(indicator, {New MouseEventArgs(MouseButtons.Left, 1, indicator.Width * 3 \ 4, indicator.Height \ 4, 0)})
                            File.AppendAllText(Args(1), "Section " & main.MdiChildren.OfType(Of frmIsmInspectionImages)().Single(Function(f) f.Visible).SelectedTab & vbLf)
                            ' Continue is clicked after this tick returns, so the section line is
                            ' written first.
                            main.BeginInvoke(New Action(AddressOf Clickable(main, "Continue").PerformClick))
                        End If
                        ' connected latches once remote control is seen. When remote control later
                        ' drops, End stops the process.
                        If Globals.Singleton.IsmRemoteControlled Then connected = True
                        If connected AndAlso Not Globals.Singleton.IsmRemoteControlled Then End
                    End Sub
                watch.Start()
            End Sub)
    End Sub

    ''' <summary>
    ''' The operator at the station: the recipe Args(0) saved with four part-tracking quadrants and
    ''' loaded again; ISM Settings... set to VacuumOffThenVacuumOn; pins retracted, grating to
    ''' measurement 1, vacuum and external light on by the machine-control buttons (still shown after
    ''' those loads); the PLC reset from Machine Status; the External Inspection Camera shown. Each
    ''' step writes a line to Args(1).
    ''' </summary>
    Public Sub Local(Args As String())
        Run(Sub(main)
                Dim lines As New List(Of String)
                Dim plc As IsmPlc = Globals.Singleton.Ism_Plc
                Dim camera As frmCamera = main.MdiChildren.OfType(Of frmCamera)().Single()

                camera.RecipeTool.LoadRecipe(New VelmeRel.Recipe.akx_recipe(Args(0)))
                Globals.Singleton.CurrentIsmSettings.DieSize = New Size(40, 30)
                ' Four part-tracking entries are added and saved, then cleared and loaded again.
                ' The count after the reload ("4 False") shows that they came back from the file
                ' without a load error.
                Globals.Singleton.CurrentIsmSettings.PartTrackingSettings.AddRange(Enumerable.Range(0, 4).Select(Function(i) New AKMFile()))
                camera.RecipeTool.SaveRecipe()
                Globals.Singleton.CurrentIsmSettings.PartTrackingSettings.Clear()
                camera.RecipeTool.LoadRecipe(New VelmeRel.Recipe.akx_recipe(Args(0)))
                lines.Add(Globals.Singleton.CurrentIsmSettings.PartTrackingSettings.Count & " " & Captions.Contains("Load Recipe Error"))

                ' The ISM Settings dialog is modal, so it is filled by this timer. The timer stops
                ' itself first so it runs only once.
                Dim settings As New Timer With {.Interval = 100}
                AddHandler settings.Tick,
                    Sub()
                        Dim dialog = Application.OpenForms.OfType(Of frmIsmSettings)().FirstOrDefault()
                        If dialog Is Nothing Then Exit Sub
                        settings.Stop()
                        ' The second combo box gets VacuumOffThenVacuumOn.
                        Controls(dialog).OfType(Of ComboBox)().ElementAt(1).SelectedItem = "VacuumOffThenVacuumOn"
                        Clickable(dialog, "OK").PerformClick()
                    End Sub
                settings.Start()
                MenuClick(main, "ISM Settings...")
                ' For example "Vacuum Off,Vacuum On VacuumOffThenVacuumOn": the recipe's
                ' measurements after the setting, and the configuration a new IsmSettings reads
                ' back.
                lines.Add(String.Join(",", camera.RecipeTool.Recipe.ProfileAcq.Select(Function(a) a.Name)) & " " & New frmIsmSettings.IsmSettings().MeasurementConfiguration.ToString())

                ' The first MDI child holding a "Retract Pins" control is taken as the
                ' machine-control window.
                Dim height As Form = main.MdiChildren.First(Function(f) Controls(f).Any(Function(c) c.Text = "Retract Pins"))
                Dim pins As Button = Clickable(height, "Retract Pins")
                ' True when the button's screen rectangle lies wholly inside the window's client
                ' area.
                lines.Add("Pins shown " & height.RectangleToScreen(height.ClientRectangle).Contains(pins.RectangleToScreen(pins.ClientRectangle)))
                pins.PerformClick()
                ' The grating button is expected to enable only after the pins have retracted.
                WaitFor(Function() Clickable(height, "Grating to Measurement 1").Enabled)
                Clickable(height, "Grating to Measurement 1").PerformClick()
                For Each toggle As CheckBox In Controls(height).OfType(Of CheckBox)().Where(Function(c) c.Text = "Vacuum" OrElse c.Text = "External Light")
                    toggle.Checked = True
                Next
                WaitFor(Function() Not plc.GratingUp)
                ' Expected "Retracted False True True": pins, grating up, vacuum valve, external
                ' light.
                lines.Add(String.Join(" ", plc.PinState, plc.GratingUp, plc.VacuumValve, plc.ExternalLight))

                MenuClick(main, "Machine Status")
                Clickable(main.MdiChildren.OfType(Of frmIsmMachineStatus)().Single(), "Reset PLC").PerformClick()
                ' After the PLC reset, the expected line is "Extended True False False".
                lines.Add(String.Join(" ", plc.PinState, plc.PinsInitialized, plc.VacuumValve, plc.ExternalLight))

                MenuClick(main, "External Inspection Camera")
                Dim picture As PictureBox = Controls(main.MdiChildren.OfType(Of frmIsmExternalCamera)().Single()).OfType(Of PictureBox)().Single()
                WaitFor(Function() picture.Image IsNot Nothing)
                ' For example "160x120" from the grey image named in the engine file.
                lines.Add(If(picture.Image Is Nothing, "no frame", picture.Image.Width & "x" & picture.Image.Height))
                File.WriteAllLines(Args(1), lines)
                End
            End Sub)
    End Sub

End Module

Public Class IsmTests

    ''' <summary>Where the station reads its external camera's light compensation (made by its installation).</summary>
    Private Shared ReadOnly Compensations As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Examplesoft", "Surface Measurement")

    ''' <summary>A folder with an ISM station file whose external inspection camera sees an even grey 160 x 120 wafer.</summary>
    Private Shared Function Station() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "IsmTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Directory.CreateDirectory(Compensations)
        ' The even grey 160 x 120 image that the engine file's camera device names as its Image.
        Using grey As New Bitmap(160, 120), g As Graphics = Graphics.FromImage(grey)
            g.Clear(Color.FromArgb(128, 128, 128))
            grey.Save(Path.Combine(folder, "grey.png"), Imaging.ImageFormat.Png)
        End Using
        File.WriteAllText(Path.Combine(folder, "Engine.xml"), "<Engine><Equipment>EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT</Equipment>" &
                          "<Camera Datafile=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.akx_disp") & """/>" &
                          "<Device Type=""PylonCamera"" Model=""acA4112-20um"" Image=""grey.png""/></Engine>")
        Return folder
    End Function

    ''' <summary>A recipe of one measurement per name over the middle of the part, failing above Limit µm of coplanarity.</summary>
    Private Shared Function Recipe(Folder As String, Limit As Integer, ParamArray Names As String()) As String
        Dim filename As String = Path.Combine(Folder, "limit" & Limit & ".akx_recipe")
        ' Each name becomes one measurement over the middle 80% of the part (0.1 to 0.9), with a
        ' coplanarity gauge failing above Limit µm. S1 uses 500 to pass and 5 to fail.
        File.WriteAllText(filename, "<AkxRecipe><ProfileAcq>" & String.Concat(Names.Select(Function(n) "<AnalysisRecipe Name=""" & n & """ DataUnit=""micron""><ROI Name=""Wafer"">" &
            "<Rectangle Type=""VelmeRel.Algorithms.NormalizedRectangleWithShape"" Shape=""Rectangle"" X=""0.1"" Y=""0.1"" Width=""0.8"" Height=""0.8"" />" &
            "<Gauge Kind=""Coplanarity"" Name=""Coplanarity"" Unit=""micron"" Precision=""2"" FailHigh=""" & Limit & " um"" /></ROI></AnalysisRecipe>")) & "</ProfileAcq></AkxRecipe>")
        Return filename
    End Function

    ''' <summary>The host end of the remote protocol: a line sent, the lines read until one starts with an ending.</summary>
    Private Class Host
        Implements IDisposable
        Private ReadOnly Client As New TcpClient
        Private ReadOnly Reader As StreamReader

        Public Sub New(Port As Integer, Child As Task(Of Integer))
            ' Retries every second while the station starts. Once the child has ended, the When
            ' filter no longer holds and the SocketException propagates.
            Do
                Try
                    Client.Connect(IPAddress.Loopback, Port)
                    Exit Do
                Catch ex As SocketException When Not Child.IsCompleted
                    Threading.Thread.Sleep(1000)
                End Try
            Loop
            ' A read waits at most 60 seconds for the station's reply.
            Client.ReceiveTimeout = 60000
            Reader = New StreamReader(Client.GetStream())
        End Sub

        ''' <summary>
        ''' With no endings, exactly one line is read. Otherwise lines are read until the last one
        ''' starts with an ending, and all of them are joined with "|".
        ''' </summary>
        Public Function Send(Line As String, ParamArray Endings As String()) As String
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Line & vbCrLf)
            Client.GetStream().Write(bytes, 0, bytes.Length)
            Dim replies As New List(Of String)
            Do
                replies.Add(Reader.ReadLine())
            Loop Until Endings.Length = 0 OrElse Endings.Any(Function(e) replies.Last().StartsWith(e))
            Return String.Join("|", replies)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Close()
        End Sub
    End Class

    <Fact>
    Public Sub S1_C9_TwoWafersThroughTheRemoteProtocolOneFailing()
        Dim folder As String = Station()
        Dim passing As String = Recipe(folder, 500, "Vacuum Off", "Vacuum On")
        Dim failing As String = Recipe(folder, 5, "Vacuum Off")
        Dim compensation As String = Path.Combine(Compensations, "IsmExternalCameraLightCompensation" & Guid.NewGuid().ToString("N") & ".akx_daq")
        Call New akx_daq(New List(Of Intensity16) From {New Intensity16(160, 120)}).save(compensation)
        Dim port As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        ' Binding port 0 makes the system pick a free port, which is read and released for the
        ' station to listen on.
        probe.Start() : port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        Dim results As String = Path.Combine(folder, "results.txt")
        Dim root As String = ProgramRun.NewUserData()
        Dim child As Task(Of Integer) = Task.Run(Function() ExitRun.RunChild("IsmRun.Remote", root, Path.Combine(folder, "Engine.xml"), 4, port & " " & results))
        Dim inspections As New List(Of String)
        Try
            Using host As New Host(port, child)
                ' The first line's reply is checked before any command. Without a recipe, start is
                ' refused.
                Assert.Equal("VelmeRel", host.Send("handshake_secret_placeholder"))
                Assert.Equal("START_ERROR: NO_RECIPE_LOADED", host.Send("start"))
                For Each wafer As String In {passing, failing}
                    Assert.Equal("LOAD_RECIPE_SUCCESSFUL: " & wafer, host.Send("lr " & wafer))
                    Dim started As String = host.Send("start", "POS_", "START_ERROR")
                    ' Start is retried up to 10 times, a second apart, while the grating is not
                    ' yet at the load position.
                    For retry As Integer = 1 To 10
                        If started <> "START_ERROR: GRATING_NOT_AT_LOAD_POSITION" Then Exit For
                        Threading.Thread.Sleep(1000)
                        started = host.Send("start", "POS_", "START_ERROR")
                    Next
                    Assert.Matches("^START: [-0-9a-f]{36},\d{8}T\d{6}\|POS_1$", started)
                    ' "START: " is 7 characters and the id 36, so the comma falls at 43.
                    ' Substring(44, 15) takes the yyyyMMddTHHmmss stamp that names the inspection
                    ' folder.
                    Dim sections As String = Path.Combine(root, started.Substring(44, 15))
                    inspections.Add(sections)
                    ' A position out of order is refused, while each expected arrival moves the
                    ' wafer on to the next position.
                    Assert.Equal("INVALID_COMMAND: at_pos_2 (expecting AT_POS1", host.Send("at_pos_2"))
                    Assert.Equal("POS_2", host.Send("at_pos_1"))
                    Assert.Equal("POS_3", host.Send("atp2"))
                    Assert.Equal("POS_4", host.Send("at_pos_3"))
                    Assert.Equal("LOAD", host.Send("at_pos_4"))
                    ' The failing wafer also asks for user input, which Remote answers with its
                    ' dialog clicks.
                    Assert.Equal(If(wafer = passing, "MEAS_RES_PASS|UNLOAD", "USER_INPUT_REQ|MEAS_RES_FAIL|UNLOAD"), host.Send("load_end", "UNLOAD"))
                    Assert.Equal("READY", host.Send("unload_end"))
                    ' The sections file of each inspection is expected to hold 5 intensity frames.
                    Assert.Equal(5, New akx_daq(Path.Combine(sections, Path.GetFileName(sections) & "_4WaferSections.akx_daq")).intensity.Count)
                Next
            End Using
            ' Exit code 0 means the station ended on the host's disconnect.
            Assert.Equal(0, child.Result)
            ' One line per completed wafer, plus the section line written when Continue was shown.
            Assert.Equal({"Wafer Vacuum Off PASS,Wafer Vacuum On PASS", "Wafer Vacuum Off FAIL", "Section 2"}, File.ReadAllLines(results))
        Finally
            File.Delete(compensation)
            ' The inspection folders were created under the user data root.
            inspections.ForEach(Sub(f) Directory.Delete(f, True))
        End Try
    End Sub

    <Fact>
    Public Sub S2_SettingsMachineControlsStatusAndExternalCamera()
        Dim folder As String = Station()
        Dim results As String = Path.Combine(folder, "results.txt")
        Dim recipe As String = IsmTests.Recipe(folder, 500, "Vacuum Off")
        Dim root As String = ProgramRun.NewUserData()
        Assert.True(ExitRun.RunChild("IsmRun.Local", root, Path.Combine(folder, "Engine.xml"), 3, recipe & " " & results) = 0, ExitRun.Output(root))
        ' Each line is one step of Local: recipe reload, settings, pins shown, machine controls,
        ' PLC reset and external camera frame.
        Assert.Equal({"4 False", "Vacuum Off,Vacuum On VacuumOffThenVacuumOn", "Pins shown True", "Retracted False True True", "Extended True False False", "160x120"}, File.ReadAllLines(results))
    End Sub

End Class
