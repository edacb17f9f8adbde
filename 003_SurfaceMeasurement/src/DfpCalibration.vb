' Runs a multi-page calibration wizard for a projector and camera surface-measurement setup.
' LaunchWizard checks its inputs, fills the setup pages from driver and engine state, empties a
' working folder and shows the wizard form modally. Each time Next enters a step page,
' wizPage_ShowFromNext locks the wizard buttons, prepares the projector and starts the
' light-compensation, XY or Z calibration step, and that step's Complete or Failed handler unlocks
' them again. The save page writes the Z coefficients, the optional XY calibration and the
' measurements to a common application-data folder and sets SaveCalibration, which
' CalibrationSaved reports. Gain, exposure, zoom and grid-offset events from the setup pages are
' raised again from this class, and Dispose detaches the wired handlers.
Imports SurfaceMeasurement.DFP

Imports VelmeRel.Algorithms
Imports VelmeRel.DFP
Imports VelmeRel.Engine
Imports VelmeRel.Utility
Imports VelmeRel.Gui
Imports System.ComponentModel
Imports VelmeRel.Engine.Drivers
Imports System.IO
Partial Public Class DfpCalibration
  Implements IDisposable

#Region " Calibration Members "

#Region " Calibration Updates "

  ''' <summary>
  ''' Jumps the wizard to the second setup page when position adjustment finishes, then unlocks all
  ''' three buttons. Invalidate, Refresh and DoEvents make the new page and button states paint
  ''' before the handler returns.
  ''' </summary>
  Private Sub mAutomatedPositionAdjustment_Complete( _
      ByVal sender As Object) _
    Handles mAutomatedPositionAdjustment.Complete

    Me.mWizard.NextTo(Me.pageSetup2)

    Me.mWizard.BackEnabled = True
    Me.mWizard.NextEnabled = True
    Me.mWizard.CancelEnabled = True
    Me.mWizard.Invalidate()
    Me.mWizard.Refresh()
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Unlocks the buttons that wizPage_ShowFromNext disabled when the second light compensation page
  ''' was entered.
  ''' </summary>
  Private Sub mLightCompensation_Complete(ByVal sender As Object) _
    Handles mLightCompensation.Complete

    Me.mWizard.BackEnabled = True
    Me.mWizard.NextEnabled = True
    Me.mWizard.CancelEnabled = True
    Me.mWizard.Refresh()
    Me.mWizard.Invalidate()
  End Sub

  ''' <summary>
  ''' Only Back is unlocked here, so Next stays disabled and the user must go back rather than
  ''' continue past a failed XY step. Cancel was already unlocked by the Finally block in
  ''' wizPage_ShowFromNext.
  ''' </summary>
  Private Sub mXyCalibration_Failed(ByVal sender As Object, ByVal e As Exception) _
    Handles mXyCalibration.Failed

    Me.mWizard.BackEnabled = True
  End Sub

  ''' <summary>
  ''' Back and Next are unlocked once the XY calibration exists. Cancel was unlocked earlier, when
  ''' the step started.
  ''' </summary>
  Private Sub mXyCalibration_Complete(ByVal sender As Object) _
    Handles mXyCalibration.Complete

    Me.mWizard.BackEnabled = True
    Me.mWizard.NextEnabled = True
  End Sub

  ''' <summary>
  ''' Without the internal license the wizard moves straight to the save page. With it, the user
  ''' gets Back and Next and stays on the Z page to look at the results first.
  ''' </summary>
  Private Sub mZCalibration_Complete(ByVal sender As Object, ByVal CalibrationTestPassed As Boolean) _
    Handles mZCalibration.Complete

    If False = VelmeRel.License.LicenseCheck.VelmeRel_Internal_License() Then
      Me.mWizard.NextTo(Me.pageSaveCalibration)
    Else
      Me.mWizard.BackEnabled = True
      Me.mWizard.NextEnabled = True
    End If
  End Sub

#End Region

#Region " Setup 1 "

#End Region

#Region " Background Image Threshold "

#End Region

#Region " Setup 2 "

#Region " Focus and Alignment "

  ''' <summary>
  ''' This sub is called when the grid vertical offset has changed.
  ''' </summary>
  ''' <param name="sender">The object that instigated the event.</param>
  ''' <param name="Offset">Indicates the number of pixels to offset the alignment grid lines from the center of the projection window.</param>
  Private Sub mSetup2_UpdateAlignmentGridVerticalOffset(ByVal sender As Object, ByVal Offset As Integer) _
    Handles mSetup2.UpdateAlignmentGridVerticalOffset

    ' Raised again with this object as sender, so outside subscribers never see the setup page
    ' itself.
    RaiseEvent UpdateAlignmentGridVerticalOffset(Me, Offset)
  End Sub

#End Region

#Region " Eldith Light "

  ''' <summary>
  ''' The event is raised when the magnification has changed.
  ''' </summary>
  ''' <param name="Sender">The object that instigated the event.</param>
  ''' <param name="Zoom">Specifies the new calibration magnification.</param>
  Private Sub mSetup2_ChangeZoom(ByVal sender As Object, ByVal Zoom As ZoomValue) Handles mSetup2.ChangeZoom
    ' Same pass-through as the grid offset. The zoom value is not changed on the way.
    RaiseEvent ChangeZoom(Me, Zoom)
  End Sub

#Region " Camera Gain "

  ''' <summary>
  ''' This event is raised when the gain has changed.
  ''' </summary>
  ''' <param name="sender">The instigator of the event.</param>
  ''' <param name="Percent">The new gain expressed as a percent.</param>
  ''' <remarks>This function simply passes the event along to anyone who subscribes.</remarks>
  Private Sub mSetup2_GainChanged(ByVal Sender As Object, ByVal Percent As Single) _
      Handles mSetup2.GainChanged, mzCalibrationSetup.GainChanged
    ' Bound to both mSetup2 and mzCalibrationSetup, so subscribers get one GainChanged stream and
    ' cannot tell which page moved the gain.
    RaiseEvent GainChanged(Me, Percent)
  End Sub

  ''' <summary>
  ''' This event is raised when the exposure has changed.
  ''' </summary>
  ''' <param name="sender">The instigator of the event.</param>
  ''' <param name="Percent">The new camera exposure expressed as a percent.</param>
  ''' <remarks>This function simply passes the event along to anyone who subscribes.</remarks>
  Private Sub mSetup2_ExposureChanged(ByVal Sender As Object, ByVal Percent As Single) _
      Handles mSetup2.ExposureChanged, mzCalibrationSetup.ExposureChanged
    ' Like GainChanged, this handles both setup pages and forwards the percent unchanged.
    RaiseEvent ExposureChanged(Me, Percent)
  End Sub

#End Region

#End Region

#End Region

#Region " Light Compensation "

#End Region

#Region " XY Calibration "

#End Region

#Region " Z Calibration Setup "

#End Region

#Region " Setup Validation "

#End Region

#Region " Z Calibration "

#End Region

#Region " Save Calibration "

#End Region

#End Region

#Region " xycalibrationtarget "

  Partial Public Class XyCalibrationTarget
    ''' <summary>
    ''' Circle pitch of the target. LaunchWizard picks a target by comparing CircleSpacing against
    ''' mCalibrationTargetSize or against 3.2 mm.
    ''' </summary>
    Private mCircleSpacing As Single_w_length
    ''' <summary>
    ''' Number of circles across and down the target grid.
    ''' </summary>
    Private mCircleGridLayout As Size
    ''' <summary>
    ''' Smallest and largest field of view, with units, that go with this target.
    ''' </summary>
    Private mMinFov As SizeF_w_length
    Private mMaxFov As SizeF_w_length

    Public Sub New()
    End Sub
  End Class

#End Region

#Region " Public Properties "
  ''' <summary>
  ''' Read straight from the Z calibration step. This class keeps no copy of its own.
  ''' </summary>
  Public ReadOnly Property VolumetricCalibration As VelmeRel.Algorithms.VolumetricCalibration
    Get
      Return Me.mZCalibration.VolumetricCalibration
    End Get
  End Property

  ''' <summary>
  ''' Entering the Z calibration page overwrites this with mSetup1.Order, so a value set here before
  ''' launch lasts only until that page starts.
  ''' </summary>
  Public Property Order As Integer
    Get
      Return Me.mZCalibration.Order
    End Get
    Set(value As Integer)
      Me.mZCalibration.Order = value
    End Set
  End Property

  ''' <summary>
  ''' Also overwritten from mSetup2.MotionSettleTime when the Z calibration page starts.
  ''' </summary>
  Public Property MotionSettleTime As Single_w_time
    Get
      Return Me.mZCalibration.MotionSettleTime
    End Get
    Set(ByVal value As Single_w_time)
      Me.mZCalibration.MotionSettleTime = value
    End Set
  End Property
#Region " Smoothing Parameters "

  ''' <summary>
  ''' Gets/sets the number of times the measured data is smoothed.
  ''' </summary>
  Public Property SmoothIterations As Integer
    Get
      ' Pure pass-through. The value lives on mZCalibration.
      Return Me.mZCalibration.SmoothIterations
    End Get
    Set(ByVal value As Integer)
      Me.mZCalibration.SmoothIterations = value
    End Set
  End Property

  ''' <summary>
  ''' Gets/sets the kernel width used to smooth measured data.
  ''' </summary>
  Public Property SmoothingKernelSize As Integer
    Get
      Return Me.mZCalibration.SmoothingKernelSize
    End Get
    Set(ByVal value As Integer)
      Me.mZCalibration.SmoothingKernelSize = value
    End Set
  End Property

#End Region
#Region " Misc "

#Region " MaximumSupportedDof "

  ''' <summary>
  ''' The getter returns a new Single_w_length built from the stored value, not the stored instance.
  ''' </summary>
  Public Property MaximumSupportedDof As Single_w_length
    Get
      Return New Single_w_length(Me.mMaximumSupportedDof)
    End Get
    Set(ByVal value As Single_w_length)
      ' Nothing and unitless values are both rejected, because LaunchWizard requires this to be
      ' set and passes it on to the first setup page.
      If value Is Nothing Then
        Throw New Exception("MaximumSupportedDov cannot be null.")

      ElseIf value.unit.is_none Then
        Throw New Exception("MaximumSupportedDov unit cannot be 'None'.")
      End If

      Me.mMaximumSupportedDof = New Single_w_length(value)
    End Set
  End Property

#End Region
#Region " CalibrationTargetSize "

  ''' <summary>
  ''' Gets/sets the current calibration target size.
  ''' </summary>
  Public Property CalibrationTargetSize As Single_w_length
    Get
      ' Returns the stored instance itself. It is Nothing when no initial target size was chosen.
      Return Me.mCalibrationTargetSize
    End Get
    Set(ByVal value As Single_w_length)
      ' Nothing is allowed and clears the choice. LaunchWizard then prefers the 3.2 mm target, or
      ' else the first target.
      If value Is Nothing Then
        Me.mCalibrationTargetSize = Nothing
        Exit Property

      ElseIf value.unit.is_none Then
        Throw New Exception("CalibrationTargetSize unit cannot be none.")

      ElseIf value.val_as(units.length.millimeter()) < 1 Then
        Throw New Exception("CalibrationTargetSize cannot be less than 1 mm.")
      End If

      Me.mCalibrationTargetSize = New Single_w_length(value)
    End Set
  End Property

#End Region

#End Region

  Public ReadOnly Property XYCalibration As VelmeRel.Engine.XYCalibration
    Get
      ' Nothing means no XY calibration was produced. wizPage_ShowFromNext uses that case to clear
      ' XY settings on the drivers.
      Return Me.mXyCalibration.Calibration
    End Get
  End Property

  Public ReadOnly Property CalibrationSaved As Boolean
    Get
      ' True only after the save page gets past the failed-test check. It is reset to False on
      ' each launch.
      Return Me.SaveCalibration
    End Get
  End Property

#End Region

#Region " Public Events "

#End Region

#Region " Protected Properties "

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' Needs a non-null owner and MaximumSupportedDof to be set before it is called. It fills the
  ''' setup pages, empties the Working folder, resets recipe tracking, and then blocks in ShowDialog
  ''' until the wizard closes.
  ''' </summary>
  Public Sub LaunchWizard(ByVal Owner As IWin32Window)
    ' Cleared before any validation, so a launch that throws still reports no saved calibration.
    Me.SaveCalibration = False

    If Owner Is Nothing Then
      Throw New Exception("Owner cannot be null.")
    End If

    If Me.mMaximumSupportedDof Is Nothing Then
      Throw New Exception("MaximumSupportedDof must be assigned before calling LaunchWizard.")
    End If

    Me.mSetup1.CameraLensFStop = String.Empty

    Dim Equipment As AnalysisEngine.Equipment_t = AnalysisEngine.singleton().Equipment
    ' Only for this one equipment value does the internal license decide between a fixed field of
    ' view and XY calibration support. Any other equipment leaves both page settings as they are.
    If Equipment = CType(28, AnalysisEngine.Equipment_t) Then
      Me.mSetup1.FixedFov = Not VelmeRel.License.LicenseCheck.VelmeRel_Internal_License()
      Me.mSetup1.SupportsXyCalibration = VelmeRel.License.LicenseCheck.VelmeRel_Internal_License()
    End If

    ' The trigger driver stores the pattern color as text. Enum.Parse throws if that text does not
    ' name a PatternColorEnum member.
    Me.mSetup1.ProjectorPatternColor = CType([Enum].Parse(GetType(DLPProjector.PatternColorEnum), DriverMgr.singleton().drv_camera_trigger().global_properties.Item(ICameraTriggerDriver.PropertyName.PatternColor).val), DLPProjector.PatternColorEnum)
    Me.mSetup1.MaximumSupportedDof = Me.mMaximumSupportedDof
    Me.mSetup1.XyCalibrationTargets = Me.mXyCalibrationTargets

    Dim Target As XyCalibrationTarget
    If Me.mCalibrationTargetSize IsNot Nothing Then
      ' A target size chosen by the caller must match one of the targets exactly; otherwise the
      ' launch is stopped with an exception.
      Target = Me.mXyCalibrationTargets.Where(Function(x) x.CircleSpacing = Me.mCalibrationTargetSize).FirstOrDefault()
      If Target Is Nothing Then
        Throw New Exception("The specified initial calibration target size ( " & Me.mCalibrationTargetSize.val_as(units.length.millimeter()) & "mm) is not currently supported.")
      End If
    Else
      ' With no size chosen, a 3.2 mm target is preferred, else the first target. Index 0 requires
      ' the target collection to hold at least one entry.
      Target = Me.mXyCalibrationTargets.Where(Function(x) x.CircleSpacing = New Single_w_length(3.2F, units.length.millimeter())).FirstOrDefault()
      If Target Is Nothing Then
        Target = Me.mXyCalibrationTargets(0)
      End If
    End If

    ' mLRes, the pixel size kept from the last save, becomes a field-of-view width: pixel width in
    ' mm times the camera's horizontal pixels, rounded to three decimals. For example 0.0125 mm ×
    ' 1280 gives 16.000 mm.
    If Me.mLRes IsNot Nothing Then
      Me.mSetup1.UserDefinedFovWidth = New Single_w_length(CSng((Me.mLRes.val_as(units.length.millimeter()).Width * DriverMgr.singleton().drv_camera().resolution.Width).ToString("F3")), units.length.millimeter())
    End If

    ' A target that is not fully defined is not pushed, and the page keeps whatever target it
    ' already had.
    If Target.FullyDefined() Then
      Me.mSetup1.CalibrationTarget = Target
    End If
    ' Called after the target and MaximumSupportedDof are set, since both feed the depth-of-field
    ' update.
    Me.mSetup1.UpdateDof()

    Dim Exposure As Single
    ' Shutter speed is scaled into the percent range of the exposure control. Only the upper end
    ' is limited, to 100.
    Exposure = CSng(CDbl(DriverMgr.singleton().drv_camera().global_properties.Item("ShutterSpeed").val) / frmCameraControl.BrightnessParameter_ScaleFactor)
    If Exposure > 100 Then
      Exposure = 100
    End If
    Me.mSetup2.Exposure = Exposure

    Me.mWizard.NextEnabled = True
    ' Sends the wizard back to the first page, so a second launch does not resume where the last
    ' one stopped.
    Me.mWizard.BackTo(Me.pageSetup1)
    Me.SaveCalibration = False

    Dim WorkingDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement")
    If Not WorkingDir.Exists Then
      WorkingDir.Create()
    End If

    ' The Working subfolder is emptied of files and, recursively, of subfolders, or created if
    ' missing, so each run starts without leftovers.
    WorkingDir = New DirectoryInfo(WorkingDir.FullName & "\Working")
    If WorkingDir.Exists Then
      Dim WorkingFile As FileInfo
      For Each WorkingFile In WorkingDir.GetFiles()
        WorkingFile.Delete()
      Next

      Dim SubDir As DirectoryInfo
      For Each SubDir In WorkingDir.EnumerateDirectories
        SubDir.Delete(True)
      Next
    Else
      WorkingDir.Create()
    End If

    ' Clears recipe-processor part tracking before the dialog opens. The save page repeats these
    ' same four resets.
    VelmeRel.Engine.RecipeProcessor.singleton().TrackedPartsGroup = String.Empty
    VelmeRel.Engine.RecipeProcessor.singleton().BaselineOccurrence.Clear()
    VelmeRel.Engine.RecipeProcessor.singleton().SkipRecipeAnalysis = False
    VelmeRel.Engine.RecipeProcessor.singleton().PartTracker = Nothing

    ' Modal. CalibrationSaved gives its final answer once this returns.
    Me.mForm.ShowDialog(Owner)
  End Sub

#End Region

#Region " Event Handlers "

#End Region

  ''' <summary>
  ''' Handles Next arrivals for the step pages, keyed on the name of the page now shown.
  ''' pageLightCompensation1 is wired here but matches no Case, so entering it does nothing.
  ''' </summary>
  Private Sub wizPage_ShowFromNext(ByVal sender As Object, ByVal e As EventArgs) Handles pageLightCompensation1.ShowFromNext, pageLightCompensation2.ShowFromNext, pageXyCalibration.ShowFromNext, pageZCalibration.ShowFromNext, pageSaveCalibration.ShowFromNext

    Dim ShowPage As String = Me.mWizard.Page.Name

    Select Case ShowPage
      ' All buttons are locked while a step runs. Each step's Complete or Failed handler unlocks
      ' them again.
      Case "pageLightCompensation2", "pageXyCalibration", "pageZCalibration"
        Me.mWizard.BackEnabled = False
        Me.mWizard.NextEnabled = False
        Me.mWizard.CancelEnabled = False
        Me.mWizard.Invalidate()
        ' The step below starts only if preparing the projector succeeds.
        Try
          ' Projector preparation: hide the alignment grid, set zero grid lines, size the
          ' projection to the trigger driver's projector resolution, and redraw the configurator
          ' on the form. A throwaway Label only supplies the default font family for the 16-point
          ' font.
          RaiseEvent ChangeAlignmentGridVisibility(Me, False)
          frmDFPCamera.ProjectorConfigurator.Singleton().SetLineCount(0, 0)
          Dim Width As Integer = DriverMgr.singleton().drv_camera_trigger().global_properties.Item(ICameraTriggerDriver.PropertyName.ProjectorResolutionWidth).val
          Dim Height As Integer = DriverMgr.singleton().drv_camera_trigger().global_properties.Item(ICameraTriggerDriver.PropertyName.ProjectorResolutionHeight).val
          frmDFPCamera.ProjectorConfigurator.Singleton().SetProjectionSize(New Size(Width, Height))
          Dim Label As Label = New Label()
          frmDFPCamera.ProjectorConfigurator.Singleton().Update(Me.mForm,
                                                                New Font(Label.Font.FontFamily, 16), Color.Black, Color.DarkGray)
          frmDFPCamera.PrepareForMeasurement()
        Catch ex As Exception
          frmDFPCamera.ProjectorConfigurator.Singleton().ConfiguratingIndicator.Visible = False
          Me.mForm.Enabled = True
          MessageBox.Show(Me.mForm, ex.Message, "DFP Calibration", MessageBoxButtons.OK, MessageBoxIcon.Warning)
          Me.mWizard.BackEnabled = True
          Exit Sub
        Finally
          Me.mWizard.CancelEnabled = True
          Me.mWizard.Invalidate()
        End Try

        If Me.mWizard.Page.Name = "pageLightCompensation2" Then
          Me.mLightCompensation.Start()

        ElseIf Me.mWizard.Page.Name = "pageXyCalibration" Then
          ' The XY step takes its stage heights from StageHeights, which is given the chosen depth
          ' of field and measurement count. It also uses the light compensation result, so the
          ' light compensation page must have run first.
          Me.mXyCalibration.MotionSettleTime = Me.mSetup2.MotionSettleTime
          Me.mXyCalibration.MeasurementHeights = Me.StageHeights(Me.mSetup1.DepthOfField, Me.mSetup1.NumberOfMeasurements)
          Me.mXyCalibration.CalibrationTarget = Me.mSetup1.CalibrationTarget
          Me.mXyCalibration.LightCompensation = Me.mLightCompensation.vr
          Me.mXyCalibration.Start()

        ElseIf Me.mWizard.Page.Name = "pageZCalibration" Then
          ' Camera field of view in mm: the user's width, with the height scaled by the sensor's
          ' aspect ratio. For example 20 mm at 1280×1024 gives 20 × 1024 / 1280 = 16 mm.
          Dim Width As Single
          Width = Me.mSetup1.UserDefinedFovWidth.val_as(units.length.millimeter)
          Dim Height As Double
          Height = Me.mSetup1.UserDefinedFovWidth.val_as(units.length.millimeter)
          Dim CameraFovSize As SizeF_w_length = New SizeF_w_length(Width, Height * (VelmeRel.Engine.DriverMgr.singleton().drv_camera().resolution.Height / VelmeRel.Engine.DriverMgr.singleton().drv_camera().resolution.Width), units.length.millimeter)

          Dim CalLRes As SizeF_w_length
          ' With an XY calibration, the camera driver applies it and the trigger driver's copy is
          ' switched off, ConfigMgr gets its own new XYCalibration, and the pixel size comes from
          ' the XY step.
          If Not Me.mXyCalibration.Calibration Is Nothing Then
            VelmeRel.Engine.DriverMgr.singleton().drv_camera().ApplyXYCalibration = True
            VelmeRel.Engine.DriverMgr.singleton().drv_camera().XYCalibration = Me.mXyCalibration.Calibration
            VelmeRel.Engine.DriverMgr.singleton().drv_camera_trigger().ApplyXYCalibration = False
            VelmeRel.Engine.DriverMgr.singleton().drv_camera_trigger().calibration_properties = Nothing
            VelmeRel.Engine.ConfigMgr.singleton().XYCalibration = New VelmeRel.Engine.XYCalibration(Me.mXyCalibration.Calibration)
            CalLRes = Me.mXyCalibration.LRes
          Else
            ' Without one, every XY setting is cleared and pixel size is field of view over pixel
            ' count. For example 20 mm / 1280 = 0.015625 mm across, and 16 mm / 1024 = 0.015625 mm
            ' down.
            VelmeRel.Engine.DriverMgr.singleton().drv_camera().ApplyXYCalibration = False
            VelmeRel.Engine.DriverMgr.singleton().drv_camera().XYCalibration = Nothing
            VelmeRel.Engine.DriverMgr.singleton().drv_camera_trigger().ApplyXYCalibration = False
            VelmeRel.Engine.DriverMgr.singleton().drv_camera_trigger().calibration_properties = Nothing
            VelmeRel.Engine.ConfigMgr.singleton().XYCalibration = Nothing
            CalLRes = New SizeF_w_length(CameraFovSize.val_as(units.length.millimeter).Width / VelmeRel.Engine.DriverMgr.singleton().drv_camera().resolution.Width,
                                         CameraFovSize.val_as(units.length.millimeter).Height / VelmeRel.Engine.DriverMgr.singleton().drv_camera().resolution.Height,
                                         units.length.millimeter)
          End If
          Me.mZCalibration.LRes = CalLRes
          Me.mZCalibration.MotionSettleTime = Me.mSetup2.MotionSettleTime
          Me.mZCalibration.MeasurementHeights = Me.StageHeights(Me.mSetup1.DepthOfField, Me.mSetup1.NumberOfMeasurements)
          Me.mZCalibration.Order = Me.mSetup1.Order
          ' Previous details are cleared before Start, so results from an earlier run through this
          ' page are not mixed in.
          Me.mZCalibration.ClearDetails()
          Me.mZCalibration.Start()
        End If
      Case "pageSaveCalibration"
        Me.mWizard.BackEnabled = False
        Me.mWizard.NextEnabled = False
        Me.mWizard.CancelEnabled = False
        Me.mWizard.Refresh()
        Me.mWizard.Invalidate()
        Application.DoEvents()

        ' Both old test files are removed first, so only this run's outcome can be left in the
        ' folder.
        Dim CalDir As New DirectoryInfo(String.Concat(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement"))
        Dim CalibrationTestFileName As String = Path.Combine(CalDir.FullName,
                                                             "FailedCalibrationTest.akx_disp")
        If File.Exists(CalibrationTestFileName) Then File.Delete(CalibrationTestFileName)

        CalibrationTestFileName = Path.Combine(CalDir.FullName,
                                               "CalibrationTest.akx_disp")
        If File.Exists(CalibrationTestFileName) Then File.Delete(CalibrationTestFileName)

        ' Without the internal license, a failed coplanarity test saves only
        ' FailedCalibrationTest.akx_disp and stops. SaveCalibration stays False and Next is
        ' unlocked, so the user can leave.
        If False = VelmeRel.License.LicenseCheck.VelmeRel_Internal_License() Then
          If Me.mZCalibration.CalibrationTestCoplanarity.Failed Then
            Me.lblSaveCalibrationInfo.Text = String.Format("Saving 'FailedCalibrationTest.akx_disp'...")
            Application.DoEvents()

            Me.mZCalibration.CalibrationTest.save(Path.Combine(CalDir.FullName, "FailedCalibrationTest.akx_disp"))

            Me.lblSaveCalibrationInfo.Text = String.Format("Saving 'FailedCalibrationTest.akx_disp'...done.")

            Me.mWizard.NextEnabled = True
            Me.mWizard.Refresh()
            Me.mWizard.Invalidate()
            Application.DoEvents()
            Exit Sub
          End If
        End If

        Me.SaveCalibration = True
        Dim LogDirName As String = Path.Combine(CalDir.FullName,
                                                "Working")

        ' The whole calibration folder, including the Working subfolder, is emptied before the new
        ' set is written, so no stale coefficient files survive.
        If CalDir.Exists Then
          Dim CalFiles() As FileInfo = CalDir.GetFiles()
          Dim CalFile As FileInfo
          For Each CalFile In CalFiles
            CalFile.Delete()
          Next

          Dim DirInfo As DirectoryInfo
          For Each DirInfo In CalDir.EnumerateDirectories
            DirInfo.Delete(True)
          Next

        Else
          CalDir.Create()
        End If

        ' Total used only for the progress text. For example, Polynomial with 4 coefficients gives
        ' 7, XY calibration adds 2 for 9, and 10 saved measurements add 11 for 20.
        Dim SaveCount As Integer
        Select Case Me.mSetup1.CalibrationMethod
          Case Setup1.CalibrationMethodValue.Fractional
            SaveCount = Me.mZCalibration.VolumetricCalibration.coefficients.Length + 1     ' coefficients + LRes 
          Case Setup1.CalibrationMethodValue.Polynomial
            SaveCount = Me.mZCalibration.VolumetricCalibration.coefficients.Length + 3     ' coefficients + domain_min, domain_max + LRes
        End Select
        If Me.mSetup1.PerformXyCalibration Then
          SaveCount = SaveCount + 2     ' XY Calibration + XY LRes
        End If
        If Me.mZCalibration.SaveCalibrationMeasurements Then
          SaveCount = SaveCount + Me.mZCalibration.CalibrationMeasurements.Count + 1
        End If

        Dim Counter = 0
        If Me.mSetup1.PerformXyCalibration Then
          Counter += 1
          Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
          Application.DoEvents()

          ' The XY calibration properties are written as XML beside the Z files.
          Me.mXyCalibration.Calibration.properties.to_xml_file(String.Concat(CalDir.FullName, "\CameraCalibration.xml"))
        End If

        VelmeRel.Engine.RecipeProcessor.singleton().TrackedPartsGroup = String.Empty
        VelmeRel.Engine.RecipeProcessor.singleton().BaselineOccurrence.Clear()
        VelmeRel.Engine.RecipeProcessor.singleton().SkipRecipeAnalysis = False
        VelmeRel.Engine.RecipeProcessor.singleton().PartTracker = Nothing

        Dim i As Int32
        ' One file per coefficient, numbered from zero: coefficients0.akx_disp,
        ' coefficients1.akx_disp, and so on.
        For i = 0 To Me.mZCalibration.VolumetricCalibration.coefficients.Length - 1
          Dim temp As akx_disp = New akx_disp(Me.mZCalibration.VolumetricCalibration.coefficients(i))
          Counter += 1
          Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
          Application.DoEvents()

          temp.save(Path.Combine(CalDir.FullName, String.Concat("coefficients", i, ".akx_disp")))
        Next i

        ' Only the Polynomial method has domain bounds, which matches the extra 2 counted for it
        ' above.
        If Me.mSetup1.CalibrationMethod = Setup1.CalibrationMethodValue.Polynomial Then
          Dim temp As akx_disp = New akx_disp(Me.mZCalibration.VolumetricCalibration.domain_min)
          Counter += 1
          Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
          Application.DoEvents()

          temp.save(Path.Combine(CalDir.FullName, "domain_min.akx_disp"))

          temp = New akx_disp(Me.mZCalibration.VolumetricCalibration.domain_max)
          Counter += 1
          Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
          Application.DoEvents()

          temp.save(Path.Combine(CalDir.FullName, "domain_max.akx_disp"))
        End If

        ' The settings text is whatever mZCalibration.ToString() produces.
        Dim outFile As New StreamWriter(Path.Combine(CalDir.FullName, "calibration_settings.txt"))
        Counter += 1
        Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
        Application.DoEvents()

        outFile.Write(Me.mZCalibration.ToString())
        outFile.Close()

        If Me.mZCalibration.SaveCalibrationMeasurements Then
          CalibrationTestFileName = "CalibrationTest.akx_disp"
          ' The Failed prefix is possible here only with the internal license, because the other
          ' case already returned above.
          If Me.mZCalibration.CalibrationTestCoplanarity.Failed Then
            CalibrationTestFileName = String.Concat("Failed", CalibrationTestFileName)
          End If
          ' Note => CalibrationTestFileName is being assigned twice in this
          ' function. Look close!
          CalibrationTestFileName = Path.Combine(CalDir.FullName,
                                                 CalibrationTestFileName)
          If File.Exists(CalibrationTestFileName) Then File.Delete(CalibrationTestFileName)

          Counter += 1
          Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
          Application.DoEvents()

          Me.mZCalibration.CalibrationTest.save(CalibrationTestFileName)
          Dim FileInfo As FileInfo
          ' Old measurement files are removed by pattern before the new numbered set is written.
          For Each FileInfo In CalDir.EnumerateFiles("CalibrationMeasurement*.akx_disp")
            FileInfo.Delete()
          Next

          For i = 0 To Me.mZCalibration.CalibrationMeasurements.Count - 1
            ' Measurement numbers are padded to two digits, and the stage height is given in
            ' microns. For example the first measurement at 250 µm becomes
            ' CalibrationMeasurement01_at_250.akx_disp. MeasurementHeights needs at least as many
            ' entries as CalibrationMeasurements.
            CalibrationTestFileName = String.Concat("CalibrationMeasurement",
                                                    (i + 1).ToString("D2"),
                                                    "_at_",
                                                    Me.mZCalibration.MeasurementHeights(i).val_as(units.length.micron()).ToString(),
                                                    ".akx_disp")
            Counter += 1
            Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data ({0}/{1})...", Counter, SaveCount)
            Application.DoEvents()

            Me.mZCalibration.CalibrationMeasurements(i).save(Path.Combine(CalDir.FullName,
                                                                          CalibrationTestFileName))
          Next i
        End If

        ' The Working log folder is removed once saving completes.
        If Directory.Exists(LogDirName) Then
          Directory.Delete(LogDirName, True)
        End If

        Me.lblSaveCalibrationInfo.Text = String.Format("Saving Calibration data...done.")

        ' Kept so that the next LaunchWizard can fill in the field-of-view width from this pixel
        ' size.
        Me.mLRes = Me.mZCalibration.LRes


        Me.mWizard.NextEnabled = True
        Me.mWizard.Refresh()
        Me.mWizard.Invalidate()
        Application.DoEvents()
    End Select
  End Sub

  ''' <summary>
  ''' Detaches every handler listed below, including the Back, Close and Cancel handlers defined
  ''' elsewhere in the class. disposedValue is set even when disposing is False, and once it is set,
  ''' later calls remove nothing.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        RemoveHandler Me.pageSetup1.ShowFromBack, AddressOf Me.wizPage_ShowFromBack
        RemoveHandler Me.pageSetup1.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.pageBadInitialStagePosition.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageBadInitialStagePosition.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.mAutomatedPositionAdjustment.Complete, AddressOf Me.mAutomatedPositionAdjustment_Complete
        RemoveHandler Me.pageSetup2.ShowFromBack, AddressOf Me.wizPage_ShowFromBack
        RemoveHandler Me.pageSetup2.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.mSetup2.UpdateAlignmentGridVerticalOffset, AddressOf Me.mSetup2_UpdateAlignmentGridVerticalOffset
        RemoveHandler Me.mSetup2.ChangeZoom, AddressOf Me.mSetup2_ChangeZoom
        RemoveHandler Me.mSetup2.GainChanged, AddressOf Me.mSetup2_GainChanged
        RemoveHandler Me.mSetup2.ExposureChanged, AddressOf Me.mSetup2_ExposureChanged
        RemoveHandler Me.pageLightCompensation1.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageLightCompensation1.ShowFromNext, AddressOf Me.wizPage_ShowFromNext
        RemoveHandler Me.pageLightCompensation1.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.pageLightCompensation2.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageLightCompensation2.ShowFromNext, AddressOf Me.wizPage_ShowFromNext
        RemoveHandler Me.pageLightCompensation2.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.mLightCompensation.Complete, AddressOf Me.mLightCompensation_Complete
        RemoveHandler Me.mXyCalibration.Failed, AddressOf Me.mXyCalibration_Failed
        RemoveHandler Me.mXyCalibration.Complete, AddressOf Me.mXyCalibration_Complete
        RemoveHandler Me.mzCalibrationSetup.GainChanged, AddressOf Me.mSetup2_GainChanged
        RemoveHandler Me.mzCalibrationSetup.ExposureChanged, AddressOf Me.mSetup2_ExposureChanged
        RemoveHandler Me.mZCalibration.Complete, AddressOf Me.mZCalibration_Complete
        RemoveHandler Me.mWizard.CloseFromCancel, AddressOf Me.mWizard_CloseFromCancel
        RemoveHandler Me.pageXyCalibration.ShowFromNext, AddressOf Me.wizPage_ShowFromNext
        RemoveHandler Me.pageXyCalibration.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.pageXyCalibration.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageZCalibrationSetup.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        RemoveHandler Me.pageZCalibrationSetup.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageZCalibration.ShowFromNext, AddressOf Me.wizPage_ShowFromNext
        RemoveHandler Me.pageZCalibration.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        RemoveHandler Me.pageSaveCalibration.ShowFromNext, AddressOf Me.wizPage_ShowFromNext
        RemoveHandler Me.pageSaveCalibration.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
      End If
    End If
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Runs the managed cleanup path, with disposing set to True.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

End Class
