' Gathers startup diagnostics into a log file, applies an optional camera resolution override read
' from a text file next to the executable, and exposes menu-driven settings to the rest of the
' form. InitializeLog creates the log folder under roaming application data, initializes LogFile,
' then probes the OS, motherboard, processor, video, memory and screen and logs each result. Each
' probe has its own Try block, so a failing query logs "n/a" and the remaining probes still run.
' The GPU menu toggle and the accuracy-check property both read their state from menu item check
' marks.
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Engine
Imports VelmeRel.MotionSystems
Imports VelmeRel.PortIO
Imports VelmeRel.Recipe
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.Utility
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Timer = VelmeRel.Timing.Timer

Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so handler methods in the form can attach to their events with Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents ctxmnuAnnotateViewer As ContextMenuStrip
    Private WithEvents myRegionOfInterest As VelmeRel.dotAnnotateExtensions.TelrovexRectangleAnnotation
    Private WithEvents myAnnotationController As Atalasoft.Annotate.UI.AnnotationController
    Private WithEvents myEStopForm As IfrmEStop
    Private WithEvents myEventManager As VelmeRel.Engine.EventMgr

    Private Sub InitializeLog()

        ' The folder is created before LogFile.init, so the log path exists even on a machine
        ' where the program has never run.
        Dim iFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        Dim strLogFile As String = iFolder & "\Velmerel\Surface Measurement\SM.log"
        Dim sFolder As String = System.IO.Path.GetDirectoryName(strLogFile)

        If System.IO.Directory.Exists(sFolder) = False Then
            System.IO.Directory.CreateDirectory(sFolder)
        End If

        LogFile.init(strLogFile)
        LogFile.info("SurfaceMeasurement", "")
        LogFile.info("SurfaceMeasurement", "")
        LogFile.info("SurfaceMeasurement", "")

        LogFile.info("SurfaceMeasurement", "***** Machine Startup *****")

        If AdministratorCheck.IsRunningAsAdmin Then LogFile.info("SurfaceMeasurement", "Running as Administrator")

        Dim sOS As String
        Dim sMotherboard As String
        ' Initialized to Nothing because the model check near the end reads it even when the
        ' motherboard query throws. In VB a Nothing string compares equal only to an empty string,
        ' so that check is then skipped.
        Dim sModel As String = Nothing
        Dim sProcessor As String
        Dim vVideo As List(Of VelmeRel.Utility.SystemInformation.VideoInfo)
        Dim bVideoError As Boolean
        Dim sMemory As String
        Dim sz As Size

        Try
            sOS = (New VelmeRel.Utility.SystemInformation.OSInfo).ToString
            If String.IsNullOrWhiteSpace(sOS) Then sOS = "n/a"
        Catch myEx As Exception
            sOS = "n/a"
        End Try
        LogFile.info("SurfaceMeasurement", "OS: " & sOS)

        Try
            sModel = VelmeRel.Utility.SystemInformation.MotherboardModel
            ' The joining space means an empty manufacturer and model give " ", which
            ' IsNullOrWhiteSpace still turns into "n/a".
            sMotherboard = VelmeRel.Utility.SystemInformation.MotherboardManufacturer & " " & sModel
            If String.IsNullOrWhiteSpace(sMotherboard) Then sMotherboard = "n/a"
        Catch myEx As Exception
            sMotherboard = "n/a"
        End Try
        LogFile.info("SurfaceMeasurement", "Motherboard: " & sMotherboard)

        Try
            sProcessor = VelmeRel.Utility.SystemInformation.Processor
            If String.IsNullOrWhiteSpace(sProcessor) Then sProcessor = "n/a"
        Catch myEx As Exception
            sProcessor = "n/a"
        End Try
        LogFile.info("SurfaceMeasurement", "Processor: " & sProcessor)

        ' A failed query logs "n/a" in the Catch and sets the flag. A Nothing or empty list logs
        ' "n/a" below. Either way "n/a" is written exactly once.
        Try
            vVideo = VelmeRel.Utility.SystemInformation.Video
        Catch myEx As Exception
            bVideoError = True
            LogFile.info("SurfaceMeasurement", "Video: n/a")
        End Try
        If Not bVideoError Then
            If vVideo Is Nothing Then
                LogFile.info("SurfaceMeasurement", "Video: n/a")
            ElseIf vVideo.Count = 0 Then
                LogFile.info("SurfaceMeasurement", "Video: n/a")
            Else
                For Each myVideo As VelmeRel.Utility.SystemInformation.VideoInfo In vVideo
                    LogFile.info("SurfaceMeasurement", "Video: " & myVideo.ToString)
                Next
            End If
        End If

        Try
            ' Memory is reported as whole gigabytes, and zero is treated as unavailable.
            Dim iMemory As Integer = VelmeRel.Utility.SystemInformation.TotalPhysicalMemory
            If iMemory = 0 Then
                sMemory = "n/a"
            Else
                sMemory = iMemory & " GB"
            End If
        Catch myEx As Exception
            sMemory = "n/a"
        End Try
        LogFile.info("SurfaceMeasurement", "Memory: " & sMemory)

        sz = System.Windows.Forms.SystemInformation.PrimaryMonitorSize

        LogFile.info("SurfaceMeasurement", "Screen Resolution: " & sz.Width & " x " & sz.Height)

        ' The serial card check runs only for this one motherboard model.
        If sModel = "IMB-1711" Then

            ' Is the SIIG card installed?  (We implement the SIIG serial port as COM10.)
            If SerialIO.ComPortExists("COM10") Then
                LogFile.info("SurfaceMeasurement", "SIIG serial card installed")
            Else
                LogFile.info("SurfaceMeasurement", "SIIG serial card not installed")
            End If
        End If
    End Sub

    Private Sub tsmiUtilizeGPUcores_Click(sender As Object, e As EventArgs)

        ' Flips the check mark and copies the new state into GPUSettings.EnableGPU, so the menu
        ' and the setting stay in step.
        tsmiUtilizeGPUcores.Checked = Not tsmiUtilizeGPUcores.Checked
        GPUSettings.EnableGPU = tsmiUtilizeGPUcores.Checked
    End Sub

    ''' <summary>
    ''' Returns silently when DIC3.txt is absent. A file that is present but empty or malformed
    ''' throws an Exception whose message names the problem.
    ''' </summary>
    Private Sub SetCustomDIC3CameraResolution()

        Dim sTextFile As String

        sTextFile = Application.StartupPath & "\DIC3.txt"

        If Not IO.File.Exists(sTextFile) Then Return

        Dim sr As New IO.StreamReader(sTextFile)

        ' Only the first line is read. The reader is closed before validation, so a thrown format
        ' error leaves no file handle open.
        Dim line As String = sr.ReadLine
        sr.Close()

        If String.IsNullOrWhiteSpace(line) Then Throw New Exception("'DIC3.txt' is empty.")

        Dim lst As List(Of String) = line.Split(","c).ToList
        ' The line must contain exactly one comma. "640,480" splits into two parts and passes;
        ' "640,480,1" gives three parts and is rejected.
        If lst.Count <> 2 Then Throw New Exception("Invalid 'DIC3.txt' formatting: first line requires a single comma.")

        Dim tWidth As Integer
        If Not Integer.TryParse(lst(0).Trim, tWidth) Then Throw New Exception("Invalid 'DIC3.txt' content: Width (" & lst(0).Trim & ") is not numeric.")
        ' Each dimension must lie in 48..4504 and be 48 plus a multiple of 8. For 640, 640-48=592
        ' and 592 Mod 8 = 0, so it is accepted. For 650, 602 Mod 8 = 2, so it is rejected.
        If tWidth < 48 Then Throw New Exception("Invalid 'DIC3.txt' content: Width (" & tWidth & ") must be at least 48 pixels.")
        If tWidth > 4504 Then Throw New Exception("Invalid 'DIC3.txt' content: Width (" & tWidth & ") cannot exceed 4504 pixels.")
        If (tWidth - 48) Mod 8 <> 0 Then Throw New Exception("Invalid 'DIC3.txt' content: Width (" & tWidth & ") - 48 must be evenly divisble by 8.")

        Dim tHeight As Integer
        If Not Integer.TryParse(lst(1).Trim, tHeight) Then Throw New Exception("Invalid 'DIC3.txt' content: Height (" & lst(1).Trim & ") is not numeric.")
        If tHeight < 48 Then Throw New Exception("Invalid 'DIC3.txt' content: Height (" & tHeight & ") must be at least 48 pixels.")
        If tHeight > 4504 Then Throw New Exception("Invalid 'DIC3.txt' content: Height (" & tHeight & ") cannot exceed 4504 pixels.")
        If (tHeight - 48) Mod 8 <> 0 Then Throw New Exception("Invalid 'DIC3.txt' content: Height (" & tHeight & ") - 48 must be evenly divisble by 8.")

        ' The size is set on the camera driver through the DriverMgr singleton, and only after
        ' both dimensions pass validation.
        VelmeRel.Engine.DriverMgr.singleton.drv_camera.resolution = New Size(tWidth, tHeight)

        ' The splash form is passed as the owner of the notification box.
        MessageBox.Show(CType(mySplash, Form), "DIC3 Camera Resolution will be set to " & tWidth & " x " & tHeight, "Custom Configuration Notification", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Public ReadOnly Property AccuracyCheckMode As Boolean
        Get
            ' Returns False while the menu item is Nothing, so callers get False rather than a
            ' NullReferenceException.
            If AccuracyCheckToolStripMenuItem Is Nothing Then
                Return False
            Else
                Return AccuracyCheckToolStripMenuItem.Checked
            End If
        End Get
    End Property

End Class
