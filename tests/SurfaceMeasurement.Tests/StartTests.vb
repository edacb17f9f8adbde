Imports System.IO
Imports VelmeRel.Engine

''' <summary>
''' The collection supplies one CameraProgram through the constructor, so both tests check the same
''' program, started once for the whole collection, instead of starting their own.
''' </summary>
<Collection("Camera station")>
Public Class StartTests
    Private ReadOnly Program As CameraProgram

    Public Sub New(Program As CameraProgram)
        Me.Program = Program
    End Sub

    <Fact>
    Public Sub M1_StartReportsLoadsTheUserDataAndOpensTheStationWindows()
        Assert.NotNull(Program.Main)
        Dim folder As String = ProgramRun.UserFolder(Program.Root)
        Dim log As String
        ' FileShare.ReadWrite lets the log be opened while the running program still has SM.log
        ' open for writing.
        Using reader As New StreamReader(New FileStream(folder & "\SM.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            log = reader.ReadToEnd()
        End Using
        Assert.Contains("***** Machine Startup *****", log)
        Assert.Contains("Screen Resolution: ", log)
        Assert.True(File.Exists(folder & "\UserConfiguration.xml"))
        ' G-100 is the grating NewUserData writes into Gratings.xml, so finding it in the
        ' singleton shows the program read that file at start.
        Assert.Contains(GratingCollection.Singleton, Function(g) g.SerialNumber = "G-100")
        Dim windows As List(Of String) = Program.StartWindows
        Assert.Contains(windows, Function(title) title.ToLower().Contains("camera"))
        Assert.Contains(windows, Function(title) title.EndsWith(" Height"))
    End Sub

    <Fact>
    Public Sub C1_CameraWindowShowsTheLiveViewWithTheRecipeTool()
        Assert.NotNull(Program.Main)
        ' Controls are touched only on the UI thread through OnUi; returning True just gives the
        ' function a result.
        Program.OnUi(Function()
                         Dim camera As frmCamera = Program.Main.MdiChildren.OfType(Of frmCamera)().Single()
                         Assert.Same(camera.ZoomTool.Viewer, camera.RecipeTool.Viewer)
                         Assert.Same(Globals.Singleton.AtalasoftImage1, camera.ZoomTool.Viewer.Image)
                         Assert.Equal(DriverMgr.singleton.drv_camera().resolution, New Drawing.Size(camera.ZoomTool.Viewer.Image.Width, camera.ZoomTool.Viewer.Image.Height))
                         Assert.True(DriverMgr.singleton.drv_camera().GrabbingContinuously)
                         Return True
                     End Function)
    End Sub

End Class

''' <summary>
''' Not in the camera collection: each test starts a child process with fresh user data, because
''' File &gt; Exit ends the whole process.
''' </summary>
Public Class ExitTests

    ''' <summary>UserConfiguration's own reader, for the file of another run.</summary>
    Private Class SavedConfiguration
        Inherits UserConfiguration
    End Class

    <Fact>
    Public Sub M2_FileExitSavesTheUserConfiguration()
        Dim root As String = ProgramRun.NewUserData()
        ' RunChild returns 0 only for a clean exit and -1 for a run killed at its time limit, so
        ' the failure message carries the child's printed output.
        Assert.True(ExitRun.RunChild("ExitRun.FileExit", root, Args:="37.5") = 0, "The program did not end through File > Exit: " & ExitRun.Output(root))
        ' A fresh instance loads the file the child saved, so 37.5 can only come from the Args
        ' value FileExit set before choosing Exit.
        Dim saved As New SavedConfiguration()
        saved.Load(ProgramRun.UserFolder(root) & "\UserConfiguration.xml", AnalysisEngine.Equipment_t.Thermoire)
        Assert.Equal(37.5F, saved.Iris)
    End Sub

End Class
