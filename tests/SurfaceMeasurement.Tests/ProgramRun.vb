Imports System.IO
Imports VelmeRel.Algorithms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program as My.Application does (a new frmMain as the main form of the thread's message
''' loop), with its user data in a folder of its own and its questions answered as a user would.
''' </summary>
Public Module ProgramRun

    ''' <summary>A new root for the program's user data (XDG_CONFIG_HOME under Mono) holding one grating.</summary>
    Public Function NewUserData() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "SurfaceMeasurement.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(UserFolder(root))
        Dim gratings As New GratingCollection()
        gratings.Add(New Grating With {.SerialNumber = "G-100", .Name = "100 lpi"})
        gratings.Save(UserFolder(root) & "\Gratings.xml")
        Return root
    End Function

    ''' <summary>The program's user folder (SM.log, UserConfiguration.xml, Gratings.xml) under a data root.</summary>
    Public Function UserFolder(Root As String) As String
        Return Root & "\Velmerel\Surface Measurement"
    End Function

    ''' <summary>
    ''' Runs the program's message loop on this (STA) thread until it ends. Message boxes are answered
    ''' Yes when Answer gives True for their caption, else No; Started runs once the camera window shows.
    ''' </summary>
    Public Sub Run(Answer As Func(Of String, Boolean), Started As Action(Of frmMain))
        Dim main As New frmMain()
        Dim shown As Boolean
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    box.DialogResult = If(Answer(box.Text), DialogResult.Yes, DialogResult.No)
                Next
                If Not shown AndAlso main.MdiChildren.OfType(Of frmCamera)().Any(Function(c) c.Visible) Then
                    shown = True
                    main.BeginInvoke(Started, main)
                End If
            End Sub
        timer.Start()
        Application.Run(main)
    End Sub

    ''' <summary>
    ''' Runs Steps off the UI thread of a child run, hands Report what they threw (Nothing when they ran
    ''' through), then ends the process from the UI thread (from another, Mono may fail on the way out).
    ''' </summary>
    Public Sub Drive(Main As frmMain, Steps As Action, Report As Action(Of Exception))
        Dim driver As New Threading.Thread(Sub()
                                               Dim failure As Exception = Nothing
                                               Try
                                                   Steps()
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                               Report(failure)
                                               Main.Invoke(Sub() Environment.Exit(0))
                                           End Sub)
        driver.IsBackground = True
        driver.Start()
    End Sub

End Module

''' <summary>
''' The test program's entry: runs, in a process of its own, the scenario whose Public Shared Sub
''' (Args As String()) is named by the first argument ("Type.Method"), with the remaining arguments.
''' One program runs per process, so stations other than the shared camera station run this way.
''' </summary>
Public Module ExitRun

    <STAThread>
    Public Sub Main(Args As String())
        Dim name As String = Args(0)
        Dim type As Type = GetType(ExitRun).Assembly.GetType("SurfaceMeasurement.Tests." & name.Substring(0, name.LastIndexOf("."c)))
        type.GetMethod(name.Substring(name.LastIndexOf("."c) + 1)).Invoke(Nothing, New Object() {Args.Skip(1).ToArray()})
    End Sub

    ''' <summary>
    ''' Runs Scenario in a child process with the user data under Root and, when given, the station of
    ''' EngineXml; returns its exit code (-1 when it had to be killed after Minutes). The shell keeps the
    ''' child's exit code and its output (Output) in Root: Mono's own exit code of a child was seen wrong.
    ''' </summary>
    Public Function RunChild(Scenario As String, Root As String, Optional EngineXml As String = Nothing, Optional Minutes As Integer = 2, Optional Args As String = "") As Integer
        Dim program As String = New Uri(GetType(ExitRun).Assembly.CodeBase).LocalPath
        Dim status As String = Path.Combine(Root, "child.exit")
        Dim start As New ProcessStartInfo("sh", "-c ""timeout -s KILL " & Minutes * 60 & " mono \""$@\"" >'" & Root & "/child.log' 2>&1; echo $? >'" & status & "'"" - """ & program & """ " & Scenario & " " & Args) With {.UseShellExecute = False}
        start.EnvironmentVariables("XDG_CONFIG_HOME") = Root
        ' The documents and Mono's file dialog settings (last folder) too: a dialog opened on another run's
        ' pictures can hang Mono's thumbnail thread when it is answered.
        start.EnvironmentVariables("HOME") = Root
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        If EngineXml IsNot Nothing Then start.EnvironmentVariables("VELMEREL_ENGINE_CONFIG") = EngineXml
        Using run As Process = Process.Start(start)
            Dim until As DateTime = DateTime.Now.AddMinutes(Minutes + 1)
            Do Until (File.Exists(status) AndAlso File.ReadAllText(status).EndsWith(vbLf)) OrElse DateTime.Now > until
                Threading.Thread.Sleep(100)
            Loop
        End Using
        Dim code As Integer = If(File.Exists(status), Integer.Parse(File.ReadAllText(status).Trim()), -1)
        Return If(code = 137, -1, code)
    End Function

    ''' <summary>What the last child run under Root printed.</summary>
    Public Function Output(Root As String) As String
        Return File.ReadAllText(Path.Combine(Root, "child.log"))
    End Function

    ''' <summary>
    ''' The program started and ended by a user: once the camera window shows, the exposure (Iris)
    ''' becomes Args(0) and File > Exit is chosen; every question is answered Yes.
    ''' </summary>
    Public Sub FileExit(Args As String())
        ProgramRun.Run(Function(caption) True,
                       Sub(main)
                           UserConfiguration.Singleton.Iris = Single.Parse(Args(0), Globalization.CultureInfo.InvariantCulture)
                           Dim fileMenu = main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "&File")
                           fileMenu.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "E&xit").PerformClick()
                       End Sub)
    End Sub

End Module
