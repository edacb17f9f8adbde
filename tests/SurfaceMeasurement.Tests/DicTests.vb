Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Atalasoft.Annotate.UI
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.LensController

''' <summary>
''' The DIC station (EQUIPMENT_CHEETAH_1000) driven as a user drives it, in a process of its own:
''' Station writes what it saw to a results file, one "key=value" a line, and ends with File > Exit.
''' </summary>
Public Module DicRun

    ''' <summary>
    ''' Results gathered by Drive, keyed by step such as "I1.viewers", plus "error" when a step
    ''' throws. They are written to the results file at the end, and a key that never appears tells
    ''' the parent run that the session stopped before that step.
    ''' </summary>
    Private ReadOnly Seen As New Dictionary(Of String, String)
    ''' <summary>
    ''' Caption of every message box the timer answered, in the order answered. Drive's checks such
    ''' as "Edit ROI Error" and "Confirm Swap Front/Back" look for a caption here after the click
    ''' that should have raised the box.
    ''' </summary>
    Private ReadOnly Captions As New List(Of String)
    ''' <summary>The base names typed into the Save Images dialogs, and the answers to Save All / Close All.</summary>
    Private ReadOnly Names As New Queue(Of String)
    ''' <summary>
    ''' One answer per Save All or Close All dialog, taken in order. Each answer must be queued
    ''' before the menu click that opens its dialog.
    ''' </summary>
    Private ReadOnly SaveAllAnswers As New Queue(Of DialogResult)
    ''' <summary>
    ''' Image folder from Args(1). The timer points every Save Images dialog here, and points Save
    ''' All here when the folder it offers does not exist.
    ''' </summary>
    Private SaveFolder As String

    ''' <summary>
    ''' Runs the program as ProgramRun.Run does, every message box answered OK or Yes (the DIC homing
    ''' question is OK / Cancel). Args: results file, image folder, [lens configuration file name,
    ''' ring and front/back configuration files].
    ''' </summary>
    Public Sub Station(Args As String())
        ' Args(0), the results file, is used only when Drive writes its results.
        SaveFolder = Args(1)
        ' Only a third argument sets the lens configuration file name, and it is set before the
        ' main form is created. Drive's Lens Control step also runs only when this argument is
        ' present.
        If Args.Length > 2 Then UserConfiguration.Singleton.LensControllerConfigurationFile = Args(2)
        Dim main As New frmMain()
        ' started keeps Drive from being launched twice. answering keeps a Save Images dialog from
        ' being filled again while its posted OK click has not yet run.
        Dim started, answering As Boolean
        ' A Windows Forms timer ticks on the UI thread through the message loop, so it also ticks
        ' while a modal dialog or message box opened by Drive is pumping messages, which is how
        ' those boxes get answered.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' ToList copies the open forms before any button is clicked, because closing a box
                ' changes Application.OpenForms while it would still be enumerated.
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    Captions.Add(box.Text)
                    ' Boxes with OK/Cancel, such as the homing question, get OK. First throws if a
                    ' box has neither an OK nor a Yes button.
                    box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK" OrElse b.Text = "Yes").PerformClick()
                Next
                ' OK is clicked later, so that the error box it may raise is answered by this timer.
                For Each dialog As frmDICimages.SaveImagesDialog In Application.OpenForms.OfType(Of frmDICimages.SaveImagesDialog)().Where(Function(d) d.Visible AndAlso Not answering).ToList()
                    ' The name is only peeked here, so the dialog opened by Save Image Pair, the
                    ' one whose queued name is "pair2", has its offered folder recorded before it
                    ' is overwritten. Peek throws if no name was queued for a visible dialog.
                    If Names.Peek() = "pair2" Then Seen("I3.pairDialogFolder") = dialog.DestinationFolder
                    dialog.DestinationFolder = SaveFolder
                    ' Names are consumed in queue order, for example "bad|name" first and then
                    ' "run1" for the same Save Images action.
                    dialog.BaseFilename = Names.Dequeue()
                    ' Set before posting, so the Where filter skips every visible Save Images
                    ' dialog until the posted click has returned.
                    answering = True
                    main.BeginInvoke(Sub()
                                         dialog.AcceptButton.PerformClick()
                                         ' Reset only after the click returns, that is, after any
                                         ' error box it raised has been answered. If a refused
                                         ' name leaves the dialog open, the next tick fills it
                                         ' with the next queued name.
                                         answering = False
                                     End Sub)
                Next
                For Each dialog As frmOptions In Application.OpenForms.OfType(Of frmOptions)().Where(Function(d) d.Visible).ToList()
                    ' Setting DialogResult on a modal form closes it, so this closes Options as OK
                    ' with millimetres chosen. The M5 step then reads the units back.
                    dialog.PositionUnits = VelmeRel.Utility.Misc.ApplicationZunits.mm
                    dialog.DialogResult = DialogResult.OK
                Next
                ' Save All's offered folder is kept where it exists.
                For Each dialog As VelmeRel.Controls.CloseMultipleWindowsDialog In Application.OpenForms.OfType(Of VelmeRel.Controls.CloseMultipleWindowsDialog)().Where(Function(d) d.Visible).ToList()
                    ' Otherwise the offered folder is replaced by SaveFolder, so the saved files
                    ' land where Drive lists them for "I3.files".
                    If Not Directory.Exists(dialog.DestinationFolder) Then dialog.DestinationFolder = SaveFolder
                    ' Dequeue throws if the answer was not queued before the dialog appeared.
                    dialog.DialogResult = SaveAllAnswers.Dequeue()
                Next
                ' Drive starts only once the cameras window is visible, that is, after the station
                ' has finished starting up.
                If Not started AndAlso main.MdiChildren.OfType(Of frmDICcameras)().Any(Function(c) c.Visible) Then
                    started = True
                    ' BeginInvoke runs Drive on the UI thread after this tick returns. Drive keeps
                    ' the message loop alive through WaitFor and modal dialogs, so the timer keeps
                    ' answering boxes while it runs.
                    main.BeginInvoke(Sub() Drive(main, Args))
                End If
            End Sub
        timer.Start()
        ' Blocks until the main form closes, which Drive causes with File > Exit at its end.
        Application.Run(main)
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order, and later steps rely on earlier ones, such as the images window
    ''' that Acquire opens. Any exception skips the remaining steps, but the results are still
    ''' written and the program still exits.
    ''' </summary>
    Private Sub Drive(Main As frmMain, Args As String())
        Try
            ' Single throws unless exactly one cameras window is open.
            Dim cameras As frmDICcameras = Main.MdiChildren.OfType(Of frmDICcameras)().Single()
            ' A pair is kept when the cameras form's member for its first viewer is not Nothing.
            ' views then lists the partners next to each other (Left, Right, Front, Back), which
            ' the loop below relies on.
            Dim pairs As List(Of String()) = {({"Left", "Right"}), ({"Front", "Back"})}.Where(Function(p) Member(cameras, "annvwr" & p(0) & "Camera") IsNot Nothing).ToList()
            Dim views As List(Of AnnotateViewer) = pairs.SelectMany(Function(p) p).Select(Function(n) DirectCast(Member(cameras, "annvwr" & n & "Camera"), AnnotateViewer)).ToList()

            ' I1: the viewers show the live buffers; the exposure label; scrolling one viewer moves its partner
            Dim live = {Globals.Singleton.AtalasoftImage1, Globals.Singleton.AtalasoftImage2, Globals.Singleton.AtalasoftImage3, Globals.Singleton.AtalasoftImage4}
            ' Written as "count,flag", for example "4,True" on the four-camera station. The flag
            ' is True only when every viewer shows one of the four global live images and the
            ' camera is grabbing continuously.
            Seen("I1.viewers") = views.Count & "," & (views.All(Function(v) live.Contains(v.Image)) AndAlso DriverMgr.singleton.drv_camera().GrabbingContinuously)
            ' Clicks the status-strip item whose text begins with "Camera Exposure". The next line
            ' records whether a visible camera control window resulted.
            cameras.Controls.OfType(Of StatusStrip)().Single().Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text.StartsWith("Camera Exposure")).PerformClick()
            Seen("I1.cameraControl") = Main.MdiChildren.OfType(Of frmCameraControl)().Any(Function(f) f.Visible).ToString()
            Dim inStep As Boolean = True
            ' Step 2 visits each partner pair once, because views holds two entries per pair.
            For i As Integer = 0 To views.Count - 1 Step 2
                ' Both zooms are set to 1 so that the two scroll positions can be compared point
                ' for point.
                views(i).Zoom = 1 : views(i + 1).Zoom = 1
                views(i).ScrollPosition = New Point(-150, -100)
                ' Partner b must follow a's new position. The next two lines check the opposite
                ' direction with a second point.
                inStep = inStep AndAlso views(i + 1).ScrollPosition = New Point(-150, -100)
                views(i + 1).ScrollPosition = New Point(-60, -40)
                inStep = inStep AndAlso views(i).ScrollPosition = New Point(-60, -40)
            Next
            Seen("I1.scrollInStep") = inStep.ToString()

            ' I5: the main window deactivated, then activated twice
            Dim handlers = Function() If(DirectCast(GetType(EventMgr).GetField("CAMERA_IMAGEEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(EventMgr.singleton), [Delegate])?.GetInvocationList().Count(Function(d) d.Target Is cameras), 0)
            ' True only when every viewer carries a "Live View Suspended" label.
            Dim suspended = Function() views.All(Function(v) v.Controls.OfType(Of Label)().Any(Function(l) l.Text = "Live View Suspended"))
            ' Form's protected handlers are invoked directly rather than by moving focus.
            ' Activating twice must still leave exactly one handler ("False,1"), so a second
            ' activation must not subscribe again.
            Raise(Main, "OnDeactivate")
            Seen("I5.deactivated") = suspended() & "," & handlers()
            Raise(Main, "OnActivated")
            Raise(Main, "OnActivated")
            Seen("I5.activated") = suspended() & "," & handlers()

            ' I4: the camera configuration dialog swaps the lenses of a set and saves it
            If Args.Length > 4 Then
                ' Args(3) is the ring (four-camera) set and Args(4) the front/back set, both
                ' copies in the fixture folder.
                Dim ring As New LensControllerConfiguration(Args(3)), frontBack As New LensControllerConfiguration(Args(4))
                Using dialog As New frmDicCameraConfiguration(True, True, New List(Of LensControllerConfiguration) From {ring, frontBack})
                    ' Show is non-modal, so Drive goes on while the dialog is open and is disposed
                    ' by Using.
                    dialog.Show()
                    dialog.LensConfiguration = frontBack
                    ' Buttons searches nested containers, so the swap buttons are found even
                    ' inside panels. The confirmation box each swap raises is answered by the
                    ' timer, and its caption is recorded.
                    Buttons(dialog).Single(Function(x) x.Text = "Swap Front/Back").PerformClick()
                    dialog.LensConfiguration = ring
                    Buttons(dialog).Single(Function(x) x.Text = "Swap Left/Right").PerformClick()
                    Seen("I4.confirmed") = Captions.Contains("Confirm Swap Front/Back") & "," & Captions.Contains("Confirm Swap Left/Right")
                End Using
            End If

            ' M5: the position unit the station starts with, then Tools > Options... with mm and OK
            Seen("M5.startUnits") = Globals.Singleton.MotionControl.PositionUnit.abbr
            MenuItem(Main, "Tools", "Options...").PerformClick()
            Dim settings As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Velmerel", "Surface Measurement", "UserConfiguration.xml")
            ' Written as "unit,flag". The flag is whether the per-user settings file on disk
            ' already holds mm as the grating unit after Options closed.
            Seen("M5.units") = UserConfiguration.Singleton.GratingPositionUnits.ToString() & "," & File.ReadAllText(settings).Contains(">mm</GratingPositionUnits>")

            ' M19: Window > Lens Control, a preset recalled and the right lens moved
            If Args.Length > 2 Then
                MenuItem(Main, "Window", "Lens Control").PerformClick()
                Dim window As frmLensControl = Main.MdiChildren.OfType(Of frmLensControl)().Single()
                ' Written as "Visible:" followed by "Description preset" for each lens control. A
                ' control with no current preset yields Nothing through ?., leaving its
                ' description and a trailing space.
                Seen("M19.window") = window.Visible & ":" & String.Join(",", window.Controls.OfType(Of LensControl)().Select(Function(l) l.Description & " " & l.CurrentPreset?.NIZF_as_CSV))
                ' Counts the answered initialization error boxes. The four-camera station expects
                ' one.
                Seen("M19.lensErrors") = Captions.Where(Function(c) c = "Surface Measurement Initialization Error").Count().ToString()
                Dim left As LensControl = Globals.Singleton.DicLeftCameraLensControl
                ' Recalls the Close preset on the left lens. After exit the saved lens file must
                ' hold "Close,20,800,4000" as that lens's last state.
                left.ConfigureLens(left.Presets.Single(Function(p) p.Name = "Close"))
                ' An unnamed preset, so the saved state begins with an empty name: ",30,300,3000"
                ' (name, iris, zoom, focus).
                Globals.Singleton.DicRightCameraLensControl.ConfigureLens(New PresetManager.Preset With {.Iris = 30, .Zoom = 300, .Focus = 3000})
            End If

            ' I2: Acquire... of a viewer opens the images window
            Dim first As frmDICimages = Acquire(Main, views(0).ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Acquire..."))
            ' Only viewers that hold an image are counted: four on the four-camera station, two on
            ' the FrontBack station.
            Dim shown As List(Of AnnotateViewer) = {"Left", "Right", "Front", "Back"}.Select(Function(n) DirectCast(Member(first, "annvwr" & n), AnnotateViewer)).Where(Function(v) v IsNot Nothing AndAlso v.Image IsNot Nothing).ToList()
            Seen("I2.images") = shown.Count.ToString()
            ' The status item containing "Intensity Range" carries the exposure, ranges and dot
            ' counts matched by the I2 assertions.
            Seen("I2.info") = Info(first)

            ' I3: own menus, zoom of a pair, Save Images (an invalid name first)
            Dim a As AnnotateViewer = shown(0), b As AnnotateViewer = shown(1)
            ' True only when the two viewers have separate menu objects and each lists exactly
            ' "Save Images..." then "Zoom", in that order.
            Seen("I3.ownMenus") = (a.ContextMenuStrip IsNot b.ContextMenuStrip AndAlso {a, b}.All(Function(v) v.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).SequenceEqual({"Save Images...", "Zoom"}))).ToString()
            ' Items(1) is Zoom, by the order checked on the previous line.
            DirectCast(a.ContextMenuStrip.Items(1), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Zoom In").PerformClick()
            ' Three "a|b" readings are joined by ";": after Zoom In, after a wheel notch over b,
            ' and after Ctrl+0 on a. CSng rounds each zoom to single precision before it is
            ' printed.
            Dim zooms As String = CSng(a.Zoom) & "|" & CSng(b.Zoom)
            ' Puts the pointer over b's centre, the same point that the wheel event below reports.
            Cursor.Position = b.PointToScreen(New Point(b.Width \ 2, b.Height \ 2))
            ' One notch (delta 120) sent through Control's protected OnMouseWheel.
            GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {New MouseEventArgs(MouseButtons.None, 0, b.Width \ 2, b.Height \ 2, 120)})
            ' " apart" is appended unless both viewers share the same scroll position with a
            ' negative X.
            zooms &= ";" & CSng(a.Zoom) & "|" & CSng(b.Zoom) & If(a.ScrollPosition = b.ScrollPosition AndAlso b.ScrollPosition.X < 0, "", " apart")
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(a, {New KeyEventArgs(Keys.Control Or Keys.D0)})
            Seen("I3.zooms") = zooms & ";" & CSng(a.Zoom) & "|" & CSng(b.Zoom)
            ' Two names are queued for one Save Images click. "bad|name" holds '|', which Windows
            ' file names reject, so "I3.refused" expects an "Edit ROI Error" box. The dialog is
            ' then filled again with "run1".
            Names.Enqueue("bad|name") : Names.Enqueue("run1")
            ' Items(0) is "Save Images...", by the order checked above.
            a.ContextMenuStrip.Items(0).PerformClick()
            ' The title is expected to lose its "*" once the images are saved.
            Seen("I3.title") = first.Text
            Seen("I3.refused") = Captions.Contains("Edit ROI Error").ToString()
            ' Expected to equal the image folder the dialog saved into.
            Seen("I3.folder") = UserConfiguration.Singleton.SaveImagePath

            ' I2 without the target dot info, then File > Save Image Pair...
            views(0).ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Include target dot info in result").PerformClick()
            Dim second As frmDICimages = Acquire(Main, views(0).ContextMenuStrip.Items(0))
            Seen("I2.infoWithoutDots") = Info(second)
            ' The timer records the folder that the Save Image Pair dialog offers, which must be
            ' the folder of the earlier save.
            Names.Enqueue("pair2")
            DirectCast(Member(second, "SaveImagePairToolStripMenuItem"), ToolStripItem).PerformClick()

            ' File > Save All (Yes) and Window > Close All Windows (No)
            Dim third As frmDICimages = Acquire(Main, views(0).ContextMenuStrip.Items(0))
            ' The window title without "*" is expected as the base name Save All writes, for
            ' example "LeftRight_<title>_0.tif".
            Dim thirdName As String = third.Text.Replace("*", "")
            ' Yes is queued before the click, because the timer dequeues the answer as soon as the
            ' dialog shows.
            SaveAllAnswers.Enqueue(DialogResult.Yes)
            MenuItem(Main, "File", "Save All...").PerformClick()
            ' Written as "name,disposed". After Save All the window is expected to be closed.
            Seen("I3.saveAll") = thirdName & "," & third.IsDisposed
            Dim fourth As frmDICimages = Acquire(Main, views(0).ContextMenuStrip.Items(0))
            ' No lets Close All Windows close without saving. The new images window must be
            ' disposed and the cameras window must stay visible.
            SaveAllAnswers.Enqueue(DialogResult.No)
            DirectCast(Member(Main, "CloseAllWindowsToolStripMenuItem"), ToolStripItem).PerformClick()
            Seen("I3.closeAll") = fourth.IsDisposed & "," & cameras.Visible
            ' Ordinal sorting makes the list independent of the file system's order. The I3
            ' assertions compare it with expected names.
            Seen("I3.files") = String.Join("|", Directory.GetFiles(SaveFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Catch ex As Exception
            ' Recorded so the failing assertion can show where and why the session stopped.
            Seen("error") = ex.ToString()
        End Try
        ' Written after the Try, so a failure still leaves every result gathered up to that point.
        File.WriteAllLines(Args(0), Seen.Select(Function(p) p.Key & "=" & p.Value.Replace(vbLf, " ")))
        ' File > Exit closes the main form, which ends Application.Run in Station and with it the
        ' child process.
        MenuItem(Main, "File", "Exit").PerformClick()
    End Sub

    ''' <summary>Clicks Item once the engine is idle and returns the images window that opens.</summary>
    Private Function Acquire(Main As frmMain, Item As ToolStripItem) As frmDICimages
        ' Windows open before the click are remembered so the new one can be told apart.
        Dim before As List(Of frmDICimages) = Main.MdiChildren.OfType(Of frmDICimages)().ToList()
        ' The click waits for an idle engine. WaitFor gives up silently after a minute, and found
        ' is then Nothing.
        WaitFor(Function() AnalysisEngine.singleton.state = AnalysisEngine.State_t.IDLE)
        Item.PerformClick()
        Dim found As frmDICimages = Nothing
        WaitFor(Function()
                    ' found is set inside the lambda and read after the wait. It stays Nothing if
                    ' no new visible window appears in time.
                    found = Main.MdiChildren.OfType(Of frmDICimages)().FirstOrDefault(Function(w) w.Visible AndAlso Not before.Contains(w))
                    Return found IsNot Nothing
                End Function)
        Return found
    End Function

    Private Sub WaitFor(Condition As Func(Of Boolean))
        ' One-minute limit. On timeout the loop just ends and the caller carries on.
        Dim until As Date = Date.Now.AddMinutes(1)
        Do Until Condition() OrElse Date.Now > until
            ' DoEvents pumps the UI thread's messages, so the timer and the program's own work
            ' proceed while Drive waits on that same thread.
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Private Function Info(Images As frmDICimages) As String
        ' Single throws unless there is exactly one status strip with one "Intensity Range" item.
        Return Images.Controls.OfType(Of StatusStrip)().Single().Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text.Contains("Intensity Range")).Text
    End Function

    Private Function MenuItem(Main As frmMain, Menu As String, Item As String) As ToolStripItem
        ' "&" is removed so that mnemonic markers do not matter: "&File" matches "File".
        Dim parent = Main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text.Replace("&", "") = Menu)
        ' Only the File menu is dropped down before its item is looked up.
        If Menu = "File" Then parent.ShowDropDown()
        Return parent.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text.Replace("&", "") = Item)
    End Function

    Private Function Buttons(Parent As Control) As IEnumerable(Of Button)
        ' Returns the parent's own buttons first, then the buttons of each child container,
        ' searched recursively to any depth.
        Return Parent.Controls.OfType(Of Button)().Concat(Parent.Controls.Cast(Of Control)().SelectMany(Function(c) Buttons(c)))
    End Function

    ''' <summary>A private field or property of the program's forms.</summary>
    Private Function Member(Owner As Object, Name As String) As Object
        Const all As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        ' A field is looked up first and a property second, public or not, on the runtime type of
        ' Owner.
        Dim field As FieldInfo = Owner.GetType().GetField(Name, all)
        Return If(field IsNot Nothing, field.GetValue(Owner), Owner.GetType().GetProperty(Name, all).GetValue(Owner))
    End Function

    Private Sub Raise(Main As frmMain, Method As String)
        ' Invokes Form's protected OnActivated or OnDeactivate on the main form with empty event
        ' arguments.
        GetType(Form).GetMethod(Method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {EventArgs.Empty})
    End Sub

    ''' <summary>The camera station with a Computar camera lens: a preset recalled, then File > Exit.</summary>
    Public Sub CameraLens(Args As String())
        ' Args(0) is the lens file name only. The test expects it to be saved back in the common
        ' application data folder where it was created.
        UserConfiguration.Singleton.LensControllerConfigurationFile = Args(0)
        ProgramRun.Run(Function(caption) True,
                       Sub(main)
                           Dim lens As LensControl = Globals.Singleton.CameraLensControl
                           ' After exit the file must hold "Close,20,800,4000" as the camera
                           ' lens's last state.
                           lens.ConfigureLens(lens.Presets.Single(Function(p) p.Name = "Close"))
                           MenuItem(main, "File", "Exit").PerformClick()
                       End Sub)
    End Sub

End Module

''' <summary>
''' Two DIC stations run once: four cameras (All) with lens controllers on Computar lenses, the back
''' one not answering, and two (FrontBack) without a lens configuration, each on a data file of its own.
''' The two-camera station was left with millimetres in Options, and saves into Documents/Velmerel/Results.
''' </summary>
Public Class DicStations
    Implements IDisposable

    ''' <summary>
    ''' A unique folder for each fixture. Dispose deletes it with all its contents.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "DicTests." & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Only the file name is passed to the four-camera station. M19 reads the file back from this
    ''' path after that station exits.
    ''' </summary>
    Public ReadOnly LensFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Velmerel", "DIC Surface Measurement", Guid.NewGuid().ToString("N") & ".akxLensConfiguration")
    ''' <summary>
    ''' The FrontBack station's image folder, under its own user-data root.
    ''' </summary>
    Public ReadOnly TwoResults As String
    ''' <summary>
    ''' Parsed results files, which are empty when a station never wrote one.
    ''' </summary>
    Public ReadOnly Four, Two As Dictionary(Of String, String)
    ''' <summary>
    ''' Exit codes of the two child runs.
    ''' </summary>
    Public ReadOnly FourExit, TwoExit As Integer

    Public Sub New()
        ' The four-camera station's image folder, passed as Args(1).
        Directory.CreateDirectory(Path.Combine(Folder, "four"))
        Directory.CreateDirectory(Path.GetDirectoryName(LensFile))
        ' One frame per camera in the order Left, Right, Front, Back: 4×3=12, 3×3=9, 3×2=6 and
        ' 2×2=4 dots. These are the dot counts the I2 pattern expects.
        DataFile("dots4.akx_phase", New Size(4, 3), New Size(3, 3), New Size(3, 2), New Size(2, 2))
        ' Front and Back frames with 5×4=20 and 4×4=16 dots.
        DataFile("dots2.akx_phase", New Size(5, 4), New Size(4, 4))
        ' Devices exist only for L1, R1 and F1. B1 from the lens sets has none, which is why the
        ' Back control shows no preset and one initialization error is expected.
        Dim lenses As XElement() = {"L1", "R1", "F1"}.Select(Function(s) <Device Type="ComputarLens" Serial=<%= s %> Model="M12Z0918"/>).ToArray()
        ' Call is needed because a Visual Basic statement cannot begin with an XML literal.
        Call <Engine><Equipment>EQUIPMENT_CHEETAH_1000</Equipment><Camera Datafile="dots4.akx_phase" DICCameraGroup="All"/><%= lenses %></Engine>.Save(Path.Combine(Folder, "four.xml"))
        Call <Engine><Equipment>EQUIPMENT_CHEETAH_1000</Equipment><Camera Datafile="dots2.akx_phase" DICCameraGroup="FrontBack"/></Engine>.Save(Path.Combine(Folder, "two.xml"))
        ' The same set is saved twice: once to the file the station loads and saves at exit, and
        ' once as a copy for the configuration dialog's swap.
        LensSet("FourCamerasLeftRightFrontBack", "Left", "L1", "Right", "R1", "Front", "F1", "Back", "B1").Save(LensFile)
        LensSet("FourCamerasLeftRightFrontBack", "Left", "L1", "Right", "R1", "Front", "F1", "Back", "B1").Save(Path.Combine(Folder, "ring.akxLensConfiguration"))
        LensSet("TwoCamerasFrontBack", "Front", "F1", "Back", "B1").Save(Path.Combine(Folder, "fb.akxLensConfiguration"))
        Dim inFolder = Function(Names As String()) String.Join(" ", Names.Select(Function(n) Path.Combine(Folder, n)))
        ' The FrontBack run gets its own root so that the settings written below, with
        ' millimetres, are what it starts with ("M5.startUnits" = "mm").
        Dim twoRoot As String = ProgramRun.NewUserData()
        TwoResults = Path.Combine(twoRoot, "Velmerel", "Results")
        Directory.CreateDirectory(TwoResults)
        File.WriteAllText(ProgramRun.UserFolder(twoRoot) & "\UserConfiguration.xml", "<property_sets><property_set name=""UserConfiguration""><GratingPositionUnits>mm</GratingPositionUnits></property_set></property_sets>")
        ' Both stations run at once on the thread pool. The four-camera run gets five arguments
        ' (results, images, lens file name, ring, front/back). The FrontBack run gets two, so its
        ' lens and configuration steps are skipped.
        Dim runs = {Task.Run(Function() ExitRun.RunChild("DicRun.Station", ProgramRun.NewUserData(), Path.Combine(Folder, "four.xml"), 5,
                                                         inFolder({"four.txt", "four"}) & " " & Path.GetFileName(LensFile) & " " & inFolder({"ring.akxLensConfiguration", "fb.akxLensConfiguration"}))),
                    Task.Run(Function() ExitRun.RunChild("DicRun.Station", twoRoot, Path.Combine(Folder, "two.xml"), 5, inFolder({"two.txt"}) & " " & TwoResults))}
        ' Result blocks until each child process has exited.
        FourExit = runs(0).Result
        TwoExit = runs(1).Result
        Four = Results("four.txt")
        Two = Results("two.txt")
    End Sub

    ''' <summary>A lens configuration of Computar lenses (location, serial number pairs) with presets and a last state each.</summary>
    Public Shared Function LensSet(Definition As String, ParamArray LocationsAndSerials As String()) As XElement
        ' One controller per location/serial pair. With eight strings, Range gives four; a lone
        ' trailing string is ignored by the integer division. Presets and states read as name,
        ' iris, zoom, focus.
        Return <LensControllerConfiguration Definition=<%= Definition %> Description=<%= Definition %>>
                   <%= Enumerable.Range(0, LocationsAndSerials.Length \ 2).Select(Function(i) _
                       <LensController Location=<%= LocationsAndSerials(2 * i) %> Manufacturer1="Computar" SerialNumber1=<%= LocationsAndSerials(2 * i + 1) %>>
                           <Presets>Wide,10,100,500|Close,20,800,4000</Presets>
                           <LastState>Wide,10,100,500</LastState>
                       </LensController>) %>
               </LensControllerConfiguration>
    End Function

    ''' <summary>A data file of one 1280×960 frame a camera: white target dots of 38 pixels on dark grey, Grids(i) of them.</summary>
    Private Sub DataFile(Name As String, ParamArray Grids As Size())
        Dim data As New akx_phase()
        For Each grid As Size In Grids
            Using frame As New Bitmap(1280, 960), g As Graphics = Graphics.FromImage(frame)
                ' No antialiasing, so each dot is pure white on the grey background.
                g.SmoothingMode = SmoothingMode.None
                g.Clear(Color.FromArgb(30, 30, 30))
                For i As Integer = 0 To grid.Width * grid.Height - 1
                    ' Dot i sits in column i Mod width and row i \ width, 150 pixels apart. For
                    ' example, in the 5×4 grid the last dot starts at (781, 631), still inside
                    ' 1280×960. The 38-pixel size is what the average-size pattern accepts as 38
                    ' or 39.
                    g.FillEllipse(Brushes.White, 181 + 150 * (i Mod grid.Width), 181 + 150 * (i \ grid.Width), 38, 38)
                Next
                ' Frames are added in grid order, which sets which camera each count belongs to.
                data.intensity.Add(New Intensity16(frame))
            End Using
        Next
        data.save(Path.Combine(Folder, Name))
    End Sub

    Private Function Results(Name As String) As Dictionary(Of String, String)
        Dim file As String = Path.Combine(Folder, Name)
        ' With no file, every Value call fails with "it ended."
        If Not IO.File.Exists(file) Then Return New Dictionary(Of String, String)
        ' Each line is split at its first "=", so values may themselves contain "=".
        Return IO.File.ReadAllLines(file).ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)), Function(l) l.Substring(l.IndexOf("="c) + 1))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The lens file lives outside Folder, so it is deleted separately.
        File.Delete(LensFile)
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class DicTests
    Implements IClassFixture(Of DicStations)

    Private ReadOnly Runs As DicStations

    Public Sub New(Runs As DicStations)
        Me.Runs = Runs
    End Sub

    Private Function Value(Run As Dictionary(Of String, String), Key As String) As String
        ' The message includes the recorded exception when the session stopped with one.
        Assert.True(Run.ContainsKey(Key), "The run did not get to " & Key & ": " & If(Run.ContainsKey("error"), Run("error"), "it ended."))
        Return Run(Key)
    End Function

    <Fact>
    Public Sub I1_CamerasWindowShowsTheGroupsLiveViewersInStep()
        Assert.Equal("4,True", Value(Runs.Four, "I1.viewers"))
        Assert.Equal("2,True", Value(Runs.Two, "I1.viewers"))
        Assert.Equal("True", Value(Runs.Four, "I1.cameraControl"))
        Assert.Equal("True", Value(Runs.Four, "I1.scrollInStep"))
        Assert.Equal("True", Value(Runs.Two, "I1.scrollInStep"))
    End Sub

    <Fact>
    Public Sub I2_AcquireShowsTheImagesWithRangesAndDotCounts()
        Assert.Equal("4", Value(Runs.Four, "I2.images"))
        ' The counts 12, 9, 6 and 4 come from the four grids DataFile draws, and the sizes 38 or
        ' 39 come from the 38-pixel dots.
        Assert.Matches("^Camera Exposure L/R: 50\.0%, F/B: 50\.0%, Left Intensity Range: \d+ \(4095 - \d+\), Right .*, Back Intensity Range: .*" &
                       "Left Dot Count: 12 \(Avg Size 3[89]\.0 x 3[89]\.0\), Right Dot Count: 9 .*Front Dot Count: 6 .*Back Dot Count: 4 ", Value(Runs.Four, "I2.info"))
        Assert.DoesNotContain("Dot Count", Value(Runs.Four, "I2.infoWithoutDots"))
        Assert.Equal("2", Value(Runs.Two, "I2.images"))
        Assert.Matches("^Camera Exposure: 50(\.0)?%, Front Intensity Range: .*, Front Dot Count: 20 .*, Back Dot Count: 16 ", Value(Runs.Two, "I2.info"))
    End Sub

    <Fact>
    Public Sub I3_SaveImagesZoomAndSaveAllHandleTheImagesWindows()
        Dim four As String = Path.Combine(Runs.Folder, "four")
        Dim saveAll As String() = Value(Runs.Four, "I3.saveAll").Split(","c)
        Dim pairs = Function(Prefixes As String(), Names As String()) Names.SelectMany(Function(n) Prefixes.SelectMany(Function(p) {p & n & "_0.tif", p & n & "_1.tif"}))
        ' Each name expands to "_0" and "_1" files per prefix: two prefixes × three names × two =
        ' 12 expected files.
        Assert.Equal(pairs({"FrontBack_", "LeftRight_"}, {saveAll(0), "pair2", "run1"}).OrderBy(Function(f) f, StringComparer.Ordinal), Value(Runs.Four, "I3.files").Split("|"c))
        Assert.Equal(pairs({"FrontBack_"}, {Value(Runs.Two, "I3.saveAll").Split(","c)(0), "pair2", "run1"}), Value(Runs.Two, "I3.files").Split("|"c))
        Using tiff As Image = Image.FromFile(Path.Combine(four, "LeftRight_run1_1.tif"))
            Assert.Equal(New Size(1280, 960), tiff.Size)
        End Using
        Assert.Equal("True", Value(Runs.Four, "I3.refused"))
        Assert.Equal(0, Runs.TwoExit)
        Assert.DoesNotContain("*", Value(Runs.Four, "I3.title"))
        Assert.Equal(four, Value(Runs.Four, "I3.folder"))
        Assert.Equal(four, Value(Runs.Four, "I3.pairDialogFolder"))
        Assert.Equal("True", saveAll(1))
        Assert.Equal("True,True", Value(Runs.Four, "I3.closeAll"))
        Assert.Equal("True", Value(Runs.Four, "I3.ownMenus"))
        ' Three zoom readings: after Zoom In, after one wheel notch over the partner, and after
        ' Ctrl+0.
        Assert.Equal("1|1;1.2|1.2;1|1", Value(Runs.Four, "I3.zooms"))
    End Sub

    <Fact>
    Public Sub I4_CameraConfigurationSwapsAndSavesTheLensSet()
        Assert.Equal("True,True", Value(Runs.Four, "I4.confirmed"))
        Dim serial = Function(File As String, Location As LensControllerProperties.LensLocation) New LensControllerConfiguration(Path.Combine(Runs.Folder, File)).OwnerController(Location).SerialNumber1
        ' After Swap Front/Back the front/back set has B1 at Front. The ring set was only swapped
        ' Left/Right, so its Front keeps F1.
        Assert.Equal("B1", serial("fb.akxLensConfiguration", LensControllerProperties.LensLocation.Front))
        Assert.Equal("R1", serial("ring.akxLensConfiguration", LensControllerProperties.LensLocation.Left))
        Assert.Equal("F1", serial("ring.akxLensConfiguration", LensControllerProperties.LensLocation.Front))
    End Sub

    <Fact>
    Public Sub I5_LiveViewIsSuspendedWhileTheMainWindowIsInactive()
        Assert.Equal("True,0", Value(Runs.Four, "I5.deactivated"))
        Assert.Equal("False,1", Value(Runs.Four, "I5.activated"))
    End Sub

    <Fact>
    Public Sub M5_OptionsOkIsKeptOnTheDicStation()
        Assert.Equal("mm,True", Value(Runs.Four, "M5.units"))
        Assert.Equal("mil", Value(Runs.Four, "M5.startUnits"))
        Assert.Equal("mm", Value(Runs.Two, "M5.startUnits"))
    End Sub

    <Fact>
    Public Sub M19_DicLensControlsComeFromTheConfigurationAndAreSavedAtExit()
        ' The Back control has no preset, leaving only "Back Camera " with its trailing space.
        Assert.Equal("True:Left Camera Wide,10,100,500,Right Camera Wide,10,100,500,Front Camera Wide,10,100,500,Back Camera ", Value(Runs.Four, "M19.window"))
        Assert.Equal("1", Value(Runs.Four, "M19.lensErrors"))
        Assert.Equal(0, Runs.FourExit)
        Dim saved As New LensControllerConfiguration(Runs.LensFile)
        Assert.Equal("Close,20,800,4000", saved.OwnerController(LensControllerProperties.LensLocation.Left).LastState.NIZF_as_CSV)
        ' The empty first field is the unnamed preset that Drive recalled on the right lens.
        Assert.Equal(",30,300,3000", saved.OwnerController(LensControllerProperties.LensLocation.Right).LastState.NIZF_as_CSV)
        Assert.Equal("Wide|Close", String.Join("|", saved.OwnerController(LensControllerProperties.LensLocation.Front).Presets.Select(Function(p) p.Name)))
    End Sub

    <Fact>
    Public Sub M19_CameraLensStateIsSavedWhereItIsLoaded()
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Velmerel", "Surface Measurement")
        Dim lensFile As String = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".akxLensConfiguration")
        Dim engine As String = Path.Combine(Runs.Folder, "camera.xml")
        Directory.CreateDirectory(folder)
        DicStations.LensSet("Camera", "CameraLens", "C9").Save(lensFile)
        ' A single CameraLens controller with serial C9 on a Thermoire engine that uses the sample
        ' displacement file.
        Call <Engine><Equipment>Thermoire</Equipment><Camera Datafile=<%= Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.akx_disp") %>/>
                 <Device Type="ComputarLens" Serial="C9" Model="M12Z0918"/></Engine>.Save(engine)
        Try
            Dim root As String = ProgramRun.NewUserData()
            ' Only the lens file name is passed. On failure, the child's output becomes the
            ' assertion message.
            Assert.True(ExitRun.RunChild("DicRun.CameraLens", root, engine, 3, Path.GetFileName(lensFile)) = 0, ExitRun.Output(root))
            Dim saved As New LensControllerConfiguration(lensFile)
            Assert.Equal("Close,20,800,4000", saved.OwnerController(LensControllerProperties.LensLocation.CameraLens).LastState.NIZF_as_CSV)
        Finally
            ' Deleted even when an assertion fails, because this file is not under the fixture
            ' folder.
            File.Delete(lensFile)
        End Try
    End Sub

End Class
