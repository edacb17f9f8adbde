Imports System.ComponentModel
Imports DesignTimeWizard
Imports VelmeRel.Algorithms
Imports VelmeRel.DFP
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports VelmeRel.Utility

''' <summary>
''' The calibration wizard's construction, its pages and the page handlers that steer it: Setup 1
''' (method, XY target, field of view, depth of field), the stage position check, Setup 2 (focus
''' and alignment), light compensation, XY calibration, Z calibration setup, Z calibration and save.
''' </summary>
Partial Public Class DfpCalibration
    Implements IDisposable

    ''' <summary>
    ''' The hidden dialog that hosts the wizard; it is the owner of the wizard's message boxes, and
    ''' its Visible flag tells the first show of Setup 1 apart from a return to it.
    ''' </summary>
    Private mForm As Form
    ''' <summary>
    ''' WithEvents pairs with the Handles clauses; page events without one are attached by
    ''' AddHandler in the constructor.
    ''' </summary>
    Private WithEvents mWizard As Wizard
    Private WithEvents pageSetup1 As WizardPage
    Private WithEvents pageBadInitialStagePosition As WizardPage
    Private WithEvents pageSetup2 As WizardPage
    Private WithEvents pageLightCompensation1 As WizardPage
    Private WithEvents pageLightCompensation2 As WizardPage
    Private WithEvents pageXyCalibration As WizardPage
    Private WithEvents pageZCalibrationSetup As WizardPage
    Private WithEvents pageZCalibration As WizardPage
    Private WithEvents pageSaveCalibration As WizardPage

    ''' <summary>
    ''' Each step panel supplies the Control that NewPage places on its wizard page; the panel
    ''' objects also carry the step's state (Busy, Validate, settings) that the page handlers read.
    ''' </summary>
    Private mSetup1 As Setup1
    Private WithEvents mSetup2 As Setup2
    Private WithEvents mAutomatedPositionAdjustment As AutomatedPositionAdjustment
    Private WithEvents mLightCompensation As LightCompensation
    Private WithEvents mXyCalibration As XyCalibrationWizardPanel
    Private WithEvents mzCalibrationSetup As zCalibrationSetup
    Private WithEvents mZCalibration As zCalibration
    Private lblLightCompensation1 As Label
    Private lblSaveCalibrationInfo As Label

    ''' <summary>
    ''' Kept here and handed to the Setup 1 panel; the constructor sets it to 10 mm, and Setup 1
    ''' caps the depth of field at it.
    ''' </summary>
    Private mMaximumSupportedDof As Single_w_length
    Private mCalibrationTargetSize As Single_w_length
    ''' <summary>
    ''' The circle-grid targets offered by Setup 1; the selected index in its combo box indexes this
    ''' list.
    ''' </summary>
    Private mXyCalibrationTargets As List(Of XyCalibrationTarget)
    Private mLRes As SizeF_w_length
    ''' <summary>
    ''' When this flag is set, the calibration is to be kept rather than discarded.
    ''' </summary>
    Private SaveCalibration As Boolean
    Private disposedValue As Boolean
    ''' <summary>Where the automatic adjustment moves the stage (Misumi position).</summary>
    Private mStagePositionAdjustment As Single_w_length

    ' What the wizard found at launch, put back when it is cancelled.
    Private mPreviousCameraXyCalibration As XYCalibration
    ''' <summary>
    ''' These snapshots are taken by KeepPreviousCalibration and written back by
    ''' mWizard_CloseFromCancel and RestoreMeasurementSettings.
    ''' </summary>
    Private mPreviousCameraApplyXyCalibration As Boolean
    Private mPreviousTriggerApplyXyCalibration As Boolean
    Private mPreviousTriggerCalibration As property_set
    Private mPreviousConfigXyCalibration As XYCalibration
    Private mPreviousRecipe As akx_recipe
    Private mPreviousMetadataOverride As Dictionary(Of String, String)

    ''' <summary>
    ''' The Setup 2 controls drive these events so the host can update its camera view, zoom and
    ''' alignment grid.
    ''' </summary>
    Public Event ChangeAlignmentGridVisibility As ChangeAlignmentGridVisibilityEventHandler
    Public Event ChangeZoom As ChangeZoomEventHandler
    Public Event ExposureChanged As ExposureChangedEventHandler
    Public Event GainChanged As GainChangedEventHandler
    Public Event UpdateAlignmentGridVerticalOffset As UpdateAlignmentGridVerticalOffsetEventHandler

    Public Sub New()
        ' Default cap on the depth of field; Setup 1 shows less only when the lens f-stop gives
        ' less.
        Me.MaximumSupportedDof = New Single_w_length(10.0F, units.length.millimeter)
        ' Three targets, each with a circle spacing, an 11 by 9 grid and two field-of-view sizes
        ' that grow with the spacing: 1 mm suits the smallest fields, 6.4 mm the largest.
        Me.mXyCalibrationTargets = New List(Of XyCalibrationTarget) From {
            New XyCalibrationTarget(New Single_w_length(1.0F, units.length.millimeter), New Size(11, 9), New SizeF_w_length(12, 10, units.length.millimeter), New SizeF_w_length(30, 24, units.length.millimeter)),
            New XyCalibrationTarget(New Single_w_length(3.2F, units.length.millimeter), New Size(11, 9), New SizeF_w_length(36, 29, units.length.millimeter), New SizeF_w_length(100, 80, units.length.millimeter)),
            New XyCalibrationTarget(New Single_w_length(6.4F, units.length.millimeter), New Size(11, 9), New SizeF_w_length(70, 56, units.length.millimeter), New SizeF_w_length(200, 160, units.length.millimeter))}

        ' The panels are created before NewPage is called, because NewPage adds each panel's
        ' Control to its page.
        Me.mSetup1 = New Setup1()
        Me.mSetup2 = New Setup2()
        Me.mAutomatedPositionAdjustment = New AutomatedPositionAdjustment()
        Me.mLightCompensation = New LightCompensation()
        Me.mXyCalibration = New XyCalibrationWizardPanel()
        Me.mzCalibrationSetup = New zCalibrationSetup()
        Me.mZCalibration = New zCalibration()
        Me.lblLightCompensation1 = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        Me.lblSaveCalibrationInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

        ' NewPage appends each page to mWizard.Pages, so the order of these calls is the order in
        ' which the wizard holds the pages. The Next handlers call NextTo only where a step is
        ' skipped or repeated.
        Me.mWizard = New Wizard With {.Dock = DockStyle.Fill}
        Me.pageSetup1 = Me.NewPage("pageSetup1", "Calibration Setup", Me.mSetup1.Control)
        Me.pageBadInitialStagePosition = Me.NewPage("pageBadInitialStagePosition", "Stage Position", Me.mAutomatedPositionAdjustment.Control)
        Me.pageSetup2 = Me.NewPage("pageSetup2", "Focus and Alignment", Me.mSetup2.Control)
        Me.pageLightCompensation1 = Me.NewPage("pageLightCompensation1", "Light Compensation", Me.lblLightCompensation1)
        Me.pageLightCompensation2 = Me.NewPage("pageLightCompensation2", "Light Compensation", Me.mLightCompensation.Control)
        Me.pageXyCalibration = Me.NewPage("pageXyCalibration", "XY Calibration", Me.mXyCalibration.Control)
        Me.pageZCalibrationSetup = Me.NewPage("pageZCalibrationSetup", "Z Calibration Setup", Me.mzCalibrationSetup.Control)
        Me.pageZCalibration = Me.NewPage("pageZCalibration", "Z Calibration", Me.mZCalibration.Control)
        Me.pageSaveCalibration = Me.NewPage("pageSaveCalibration", "Save Calibration", Me.lblSaveCalibrationInfo)

        ' A fixed, non-resizable 470 x 320 dialog; the wizard fills it.
        Me.mForm = New Form With {.Text = "DFP Calibration", .ClientSize = New Size(470, 320), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                  .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterParent}
        Me.mForm.Controls.Add(Me.mWizard)

        ' The handlers that no Handles clause wires (Dispose detaches the same list).
        AddHandler Me.pageSetup1.ShowFromBack, AddressOf Me.wizPage_ShowFromBack
        AddHandler Me.pageSetup1.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageBadInitialStagePosition.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageBadInitialStagePosition.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageSetup2.ShowFromBack, AddressOf Me.wizPage_ShowFromBack
        AddHandler Me.pageSetup2.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageLightCompensation1.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageLightCompensation1.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageLightCompensation2.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageLightCompensation2.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        ' Cancel is handled for the whole wizard, not per page, so it runs from any step.
        AddHandler Me.mWizard.CloseFromCancel, AddressOf Me.mWizard_CloseFromCancel
        AddHandler Me.pageXyCalibration.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageXyCalibration.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageZCalibrationSetup.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
        AddHandler Me.pageZCalibrationSetup.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageZCalibration.CloseFromBack, AddressOf Me.wizPage_CloseFromBack
        AddHandler Me.pageSaveCalibration.CloseFromNext, AddressOf Me.wizPage_CloseFromNext
    End Sub

    ''' <summary>
    ''' Each call both wraps Content in a new page and appends that page to the wizard. Calling it
    ''' again adds a further page rather than replacing one.
    ''' </summary>
    Private Function NewPage(ByVal Name As String, ByVal Title As String, ByVal Content As Control) As WizardPage
        Dim Page As New WizardPage With {.Name = Name, .Title = Title}
        Page.Controls.Add(Content)
        Me.mWizard.Pages.Add(Page)
        Return Page
    End Function

    ''' <summary>
    ''' Shared, so the nested Setup panels build their labels with it. Every label is 21 pixels
    ''' high, matching the rows of their layouts.
    ''' </summary>
    Private Shared Function NewLabel(ByVal Text As String, ByVal Location As Point, ByVal Width As Integer) As Label
        Return New Label With {.Text = Text, .Location = Location, .Size = New Size(Width, 21), .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    ''' <summary>
    ''' The lateral resolution (mm/pixel): the caller's before LaunchWizard, the Z calibration's after
    ''' a save.
    ''' </summary>
    Public Property LRes As SizeF_w_length
        Get
            ' Hands out a new SizeF_w_length built from the stored value; a Nothing field stays
            ' Nothing.
            Return If(Me.mLRes Is Nothing, Nothing, New SizeF_w_length(Me.mLRes))
        End Get
        Set(ByVal value As SizeF_w_length)
            ' The stored value is likewise built anew from the one passed in, so the caller's
            ' object and the wizard's are separate instances.
            Me.mLRes = If(value Is Nothing, Nothing, New SizeF_w_length(value))
        End Set
    End Property

    ''' <summary>Whether Setup 2 offers the alignment grid's vertical offset.</summary>
    Public Property AlignmentGridVerticalOffsetVisible As Boolean
        Get
            ' Forwards to Setup 2, which owns the flag and shows or hides its offset controls.
            Return Me.mSetup2.AlignmentGridVerticalOffsetVisible
        End Get
        Set(ByVal value As Boolean)
            Me.mSetup2.AlignmentGridVerticalOffsetVisible = value
        End Set
    End Property

    ''' <summary>
    ''' NumberOfMeasurements stage heights spread evenly over DepthOfField around the start position
    ''' (0), lowest first, in whole microns. For example, 1 mm and 5 give -500, -250, 0, 250, 500 µm.
    ''' </summary>
    Private Function StageHeights(ByVal DepthOfField As Single_w_length, ByVal NumberOfMeasurements As Integer) As List(Of Single_w_length)
        Dim Range As Double = DepthOfField.val_as(units.length.micron)
        Dim Heights As New List(Of Single_w_length)
        For i As Integer = 0 To NumberOfMeasurements - 1
            Dim Height As Double = If(NumberOfMeasurements > 1, -Range / 2 + i * Range / (NumberOfMeasurements - 1), 0)
            Heights.Add(New Single_w_length(CSng(Math.Round(Height)), units.length.micron))
        Next
        Return Heights
    End Function

#Region " Wizard page handlers "

    ''' <summary>
    ''' Both pages that can be shown from Back share this handler, so the switch is on the page
    ''' being shown.
    ''' </summary>
    Private Sub wizPage_ShowFromBack(ByVal sender As Object, ByVal e As EventArgs)
        Select Case Me.mWizard.Page.Name
            Case "pageSetup1"
                ' LaunchWizard shows the first page before the dialog opens: that is the state a
                ' cancel returns to.
                If Not Me.mForm.Visible Then Me.KeepPreviousCalibration()
            Case "pageSetup2"
                ' Returning to Setup 2 re-announces the grid state, so the host shows or hides the
                ' alignment grid to match the page again.
                RaiseEvent ChangeAlignmentGridVisibility(Me, Me.mSetup2.AlignmentGridVerticalOffsetVisible)
        End Select
    End Sub

    ''' <summary>
    ''' Runs as Next leaves a page. Cases that call NextTo choose the next page themselves; the
    ''' other cases only prepare state before the wizard moves on.
    ''' </summary>
    Private Sub wizPage_CloseFromNext(ByVal sender As Object, ByVal e As EventArgs)
        Select Case Me.mWizard.Page.Name
            Case "pageSetup1"
                Try
                    ' Validate throws on bad settings. InitialStagePositionOk also throws when the
                    ' calibration range exceeds the stage travel, so both failures reach the same
                    ' message box below.
                    Me.mSetup1.Validate()
                    If Not Me.InitialStagePositionOk() Then
                        ' When the stage cannot reach the calibration heights, the adjustment page
                        ' is inserted before Setup 2; InitialStagePositionOk has already filled in
                        ' its message and target.
                        Me.mWizard.NextTo(Me.pageBadInitialStagePosition)
                        Exit Sub
                    End If
                Catch ex As Exception
                    MessageBox.Show(Me.mForm, ex.Message, "DFP Calibration", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' Naming the current page keeps the user on Setup 1 to correct the settings.
                    Me.mWizard.NextTo(Me.pageSetup1)
                    Exit Sub
                End Try
                Me.mWizard.NextTo(Me.pageSetup2)

            Case "pageBadInitialStagePosition"
                ' The page stays while the stage moves; the Complete handler goes on to Setup 2.
                Me.mWizard.NextTo(Me.pageBadInitialStagePosition)
                ' All navigation stays off while the background move runs. The Failed handler
                ' turns Back and Cancel on again, and the Complete handler takes the wizard on.
                Me.mWizard.BackEnabled = False
                Me.mWizard.NextEnabled = False
                Me.mWizard.CancelEnabled = False
                ' The target was stored by InitialStagePositionOk when it found the position
                ' unsuitable.
                Me.mAutomatedPositionAdjustment.Start(Me.mStagePositionAdjustment)

            Case "pageSetup2"
                ' Without an XY calibration, both light compensation pages and the XY page are
                ' skipped.
                If Not Me.mSetup1.PerformXyCalibration Then
                    Me.mWizard.NextTo(Me.pageZCalibrationSetup)
                ElseIf Me.mSetup1.PerformLightCompensation Then
                    ' These two branches only set the instruction on the first light compensation
                    ' page, which follows Setup 2 in page order.
                    Me.lblLightCompensation1.Text = "Remove any target so that the projector lights the bare stage, then press NEXT to measure the light compensation."
                Else
                    Me.lblLightCompensation1.Text = "Install the XY Calibration target and press NEXT to continue."
                End If

            Case "pageLightCompensation1"
                ' Without light compensation, the measuring page is skipped and the XY target page
                ' comes next.
                If Not Me.mSetup1.PerformLightCompensation Then Me.mWizard.NextTo(Me.pageXyCalibration)

            Case "pageXyCalibration"
                ' The live view is restarted as the XY step is left, so the Z steps start with it
                ' running.
                StartLiveView()

            Case "pageZCalibrationSetup"
                ' The Z step starts from the optics height offset entered on its setup page, so
                ' that page must be left by Next before the Z calibration runs.
                Me.mZCalibration.StartOffset = Me.mzCalibrationSetup.OpticsHeightOffset

            Case "pageSaveCalibration"
                ' Next on the last page finishes the wizard, so the measurement settings and live
                ' view come back here as on cancel.
                Me.RestoreMeasurementSettings()
        End Select
    End Sub

    ''' <summary>Back returns to the page the user came from; leaving a measuring step restarts the live view.</summary>
    Private Sub wizPage_CloseFromBack(ByVal sender As Object, ByVal e As EventArgs)
        Select Case Me.mWizard.Page.Name
            ' These three pages run measurements; going back from any of them restarts the live
            ' view.
            Case "pageLightCompensation2", "pageXyCalibration", "pageZCalibration"
                StartLiveView()
        End Select
    End Sub

    ''' <summary>
    ''' Stops the running step and waits for it, then puts back the calibration found at launch. The
    ''' Z step's Complete is held off meanwhile, since it would move on to the save page.
    ''' </summary>
    Private Sub mWizard_CloseFromCancel(ByVal sender As Object, ByVal e As EventArgs)
        ' Navigation is locked so that no further page handler runs while the running steps wind
        ' down.
        Me.mWizard.BackEnabled = False
        Me.mWizard.NextEnabled = False
        Me.mWizard.CancelEnabled = False
        ' Removed before the waits, so a Z run that completes while cancelling cannot advance the
        ' wizard to the save page.
        RemoveHandler Me.mZCalibration.Complete, AddressOf Me.mZCalibration_Complete
        Try
            ' Only the XY and Z steps are cancelled; the stage move and the light compensation are
            ' waited out.
            Me.mXyCalibration.Cancel()
            Me.mZCalibration.Cancel()
            ' A BackgroundWorker leaves IsBusy only after its completion is processed on the UI
            ' thread, so the loop pumps messages with DoEvents. Without this the wait would never
            ' end. The short sleep keeps the loop from spinning.
            Do While Me.mAutomatedPositionAdjustment.Busy OrElse Me.mLightCompensation.Busy OrElse Me.mXyCalibration.Busy OrElse Me.mZCalibration.Busy
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
        Finally
            ' In a Finally block so the Complete handler is attached again even when a Cancel call
            ' throws.
            AddHandler Me.mZCalibration.Complete, AddressOf Me.mZCalibration_Complete
        End Try

        ' The camera is used without a null check, while the trigger driver is optional: with no
        ' trigger, its snapshot is neither taken nor restored.
        Dim Camera As ICameraDriver = DriverMgr.singleton().drv_camera()
        Camera.XYCalibration = Me.mPreviousCameraXyCalibration
        Camera.ApplyXYCalibration = Me.mPreviousCameraApplyXyCalibration
        Dim Trigger As ICameraTriggerDriver = DriverMgr.singleton().drv_camera_trigger()
        If Trigger IsNot Nothing Then
            Trigger.ApplyXYCalibration = Me.mPreviousTriggerApplyXyCalibration
            Trigger.calibration_properties = Me.mPreviousTriggerCalibration
        End If
        ' The configuration's XY calibration is restored as well as the drivers', so all three
        ' hold the values found at launch.
        ConfigMgr.singleton().XYCalibration = Me.mPreviousConfigXyCalibration
        ' This runs after the calibration is put back, and it also restores the recipe and
        ' metadata.
        Me.RestoreMeasurementSettings()
    End Sub

    ''' <summary>
    ''' Back and Cancel come back on, but Next stays off after a failed move, so the user must
    ''' change the settings or cancel. The panel's label already shows the error.
    ''' </summary>
    Private Sub mAutomatedPositionAdjustment_Failed(ByVal sender As Object, ByVal e As Exception) _
        Handles mAutomatedPositionAdjustment.Failed

        Me.mWizard.BackEnabled = True
        Me.mWizard.CancelEnabled = True
    End Sub

    ''' <summary>
    ''' Called only on the first show of Setup 1. It snapshots references, and the later steps
    ''' replace these settings rather than editing the snapshotted objects.
    ''' </summary>
    Private Sub KeepPreviousCalibration()
        Dim Camera As ICameraDriver = DriverMgr.singleton().drv_camera()
        Me.mPreviousCameraXyCalibration = Camera.XYCalibration
        Me.mPreviousCameraApplyXyCalibration = Camera.ApplyXYCalibration
        Dim Trigger As ICameraTriggerDriver = DriverMgr.singleton().drv_camera_trigger()
        If Trigger IsNot Nothing Then
            Me.mPreviousTriggerApplyXyCalibration = Trigger.ApplyXYCalibration
            ' With no trigger driver, both trigger snapshots keep their previous values.
            Me.mPreviousTriggerCalibration = Trigger.calibration_properties
        End If
        Me.mPreviousConfigXyCalibration = ConfigMgr.singleton().XYCalibration
        ' The recipe and metadata override are saved because the calibration steps replace them;
        ' RestoreMeasurementSettings puts them back.
        Me.mPreviousRecipe = RecipeProcessor.singleton().AkxRecipe
        Me.mPreviousMetadataOverride = RecipeProcessor.singleton().MetadataOverrideGlobal
    End Sub

    ''' <summary>
    ''' At finish or cancel: the measurement recipe and settings the steps replaced come back, and the
    ''' live view the steps stopped starts again.
    ''' </summary>
    Private Sub RestoreMeasurementSettings()
        ' This runs at both finish and cancel, so the launch recipe always returns. Recipe
        ' analysis is turned back on, since the steps may have turned it off.
        RecipeProcessor.singleton().AkxRecipe = Me.mPreviousRecipe
        RecipeProcessor.singleton().SkipRecipeAnalysis = False
        ' A metadata override that was Nothing at launch is not written back, so whatever the
        ' steps left in place stays.
        If Me.mPreviousMetadataOverride IsNot Nothing Then RecipeProcessor.singleton().MetadataOverrideGlobal = Me.mPreviousMetadataOverride
        If DriverMgr.singleton().drv_camera_trigger() IsNot Nothing Then
            ' The fringe shift direction goes back to its default only when a trigger driver
            ' exists.
            DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShift2Direction).set(DLPProjector.FringeShift2DirectionEnum.DefaultDirection)
        End If
        StartLiveView()
    End Sub

    ''' <summary>
    ''' A failure is logged rather than thrown, so finishing, cancelling and page changes go on
    ''' without the live view.
    ''' </summary>
    Private Shared Sub StartLiveView()
        Try
            frmDFPCamera.StartLiveView()
        Catch ex As Exception
            LogFile.error("DfpCalibration", "Live view could not be restarted: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The equipment whose Z stage is the single-axis Misumi (as in zCalibration).</summary>
    Private Shared Function UsesMisumiStage() As Boolean
        ' Only these equipment types use the Misumi stage, so only they get the initial position
        ' check.
        Select Case AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.THERMAL_DFP, AnalysisEngine.Equipment_t.DFS, AnalysisEngine.Equipment_t.ALPHA_STATION, AnalysisEngine.Equipment_t.UNIVERSAL
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Whether the Misumi stage can travel half the depth of field both ways from where it is; if
    ''' not, the bad position page is told where the stage must go (throws when the range exceeds
    ''' the travel).
    ''' </summary>
    Private Function InitialStagePositionOk() As Boolean
        ' Other equipment skips the check and goes straight from Setup 1 to Setup 2.
        If Not UsesMisumiStage() Then Return True
        ' Half of the calibration range in millimetres, compared with the stage position and its
        ' top limit. Both are taken as millimetres, as the messages state.
        Dim Half As Single = Me.mSetup1.DepthOfField.val_as(units.length.millimeter) / 2
        Dim Position As Single = Globals.Singleton.SingleAxisMisumi.MisumiC1.CurrentPosition
        Dim Top As Single = Globals.Singleton.SingleAxisMisumi.MisumiC1.Parameter(VelmeRel.MotionSystems.MisumiC1.ParameterNumberValue.TopLimit)
        ' The stage is fine when position ± half stays within 0 .. Top. For example, with a 4 mm
        ' range, Half = 2; a stage at 10 mm on 50 mm of travel passes (8 ≥ 0, 12 ≤ 50).
        If Position - Half >= 0 AndAlso Position + Half <= Top Then Return True
        ' When the whole range exceeds the travel, no position works, so this throws instead; the
        ' Setup 1 handler shows the message.
        If 2 * Half > Top Then Throw New Exception("The calibration range (" & (2 * Half).ToString("F2") & " mm) is larger than the stage travel (" & Top & " mm).")

        ' The current position is clamped into Half .. Top − Half, so the move is as short as
        ' possible. For example, Position 1, Half 2, Top 50 gives min(max(1, 2), 48) = 2 mm.
        Me.mStagePositionAdjustment = New Single_w_length(Math.Min(Math.Max(Position, Half), Top - Half), units.length.millimeter)
        Me.mAutomatedPositionAdjustment.Message = "The stage is at " & Position.ToString("F2") & " mm, too near the end of its travel (0 - " & Top & " mm) for a calibration range of ±" & Half.ToString("F2") & " mm." &
            vbLf & vbLf & "Press NEXT to move the stage to " & Me.mStagePositionAdjustment.val_as(units.length.millimeter).ToString("F2") & " mm, or BACK to change the settings."
        Return False
    End Function

#End Region

#Region " Wizard panels "

    ''' <summary>Moves the Z stage to a position from which the calibration heights can be reached.</summary>
    Private Class AutomatedPositionAdjustment
        Inherits WizardPanel

        ''' <summary>
        ''' The outer class handles these events. Failed re-enables navigation, and Complete goes on
        ''' to Setup 2.
        ''' </summary>
        Public Event Complete(ByVal sender As Object)
        Public Event Failed(ByVal sender As Object, ByVal e As Exception)

        Private lblInfo As Label
        Private mBackgroundWorker As BackgroundWorker

        Public Sub New()
            Me.lblInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            mPanel.Controls.Add(Me.lblInfo)
            Me.mBackgroundWorker = New BackgroundWorker()
            ' The move runs on the worker thread; an exception from MoveTo comes back as e.Error
            ' in RunWorkerCompleted.
            AddHandler Me.mBackgroundWorker.DoWork, Sub(sender, e) Globals.Singleton.SingleAxisMisumi.MoveTo(CType(e.Argument, Single_w_length))
            AddHandler Me.mBackgroundWorker.RunWorkerCompleted, AddressOf mBackgroundWorker_RunWorkerCompleted
        End Sub

        Public Property Message As String
            Get
                Return Me.lblInfo.Text
            End Get
            Set(ByVal value As String)
                Me.lblInfo.Text = value
            End Set
        End Property

        Public ReadOnly Property Busy As Boolean
            Get
                ' Read by the cancel handler's wait loop.
                Return Me.mBackgroundWorker.IsBusy
            End Get
        End Property

        Public Sub Start(ByVal Position As Single_w_length)
            Me.lblInfo.Text = "Moving the stage to " & Position.val_as(units.length.millimeter).ToString("F2") & " mm..."
            ' RunWorkerAsync throws if the worker is still busy. Navigation is disabled before
            ' Start is called, so Next cannot start a second move.
            Me.mBackgroundWorker.RunWorkerAsync(Position)
        End Sub

        Private Sub mBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            ' This completion is raised on the thread that started the worker, so the label can be
            ' set and the outer handlers run directly.
            If e.Error Is Nothing Then
                Me.lblInfo.Text = "The stage has been moved."
                RaiseEvent Complete(Me)
            Else
                Me.lblInfo.Text = "The stage could not be moved: " & e.Error.Message
                RaiseEvent Failed(Me, e.Error)
            End If
        End Sub
    End Class

    Partial Private Class LightCompensation
        ''' <summary>
        ''' These three Busy properties report their panel's worker, so the cancel handler can wait
        ''' for every step in the same way.
        ''' </summary>
        Public ReadOnly Property Busy As Boolean
            Get
                Return mBackgroundWorker.IsBusy
            End Get
        End Property
    End Class

    Partial Private Class XyCalibrationWizardPanel
        Public ReadOnly Property Busy As Boolean
            Get
                Return mBackgroundWorker.IsBusy
            End Get
        End Property
    End Class

    Partial Private Class zCalibration
        Public ReadOnly Property Busy As Boolean
            Get
                Return mBackgroundWorker.IsBusy
            End Get
        End Property
    End Class

    Partial Public Class Setup1
        Private mFixedFov As Boolean
        ''' <summary>
        ''' XY calibration is offered by default; setting this to False also unchecks the XY check
        ''' box.
        ''' </summary>
        Private mSupportsXyCalibration As Boolean = True

        Public Sub New()
            ' The camera resolution is read once here; it gives the field-of-view height and the
            ' pixel size in UpdateDof.
            CameraResolution = DriverMgr.singleton().drv_camera().resolution
            mCameraLensFStop = String.Empty
            mToolTip = New ToolTip()

            ' The method, order and measurement count are offered with the internal licence only;
            ' otherwise the properties give fractional, order 2 and 19 measurements.
            If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License() Then
                lblMethod = NewLabel("Method", New Point(8, 6), 150)
                rbtFractional = New RadioButton With {.Text = "Fractional", .Checked = True, .AutoSize = True, .Location = New Point(160, 6)}
                rbtPolynomial = New RadioButton With {.Text = "Polynomial", .AutoSize = True, .Location = New Point(250, 6)}
                lblOrder = NewLabel("Order", New Point(340, 6), 40)
                ' The order applies to the polynomial method only, so it starts disabled and the
                ' radio button handlers switch it.
                nudOrder = New NumericUpDown With {.Minimum = 2, .Maximum = 5, .Value = 2, .Width = 50, .Location = New Point(382, 6), .Enabled = False}
                lblNumberOfMeasurements = NewLabel("# Meas", New Point(300, 174), 60)
                ' The count runs from 3 to 51, and the arrows step it by two from 19.
                nudNumberOfMeasurements = New NumericUpDown With {.Minimum = 3, .Maximum = 51, .Increment = 2, .Value = 19, .Width = 50, .Location = New Point(362, 174)}
                AddHandler rbtFractional.Click, AddressOf rbtFractional_Click
                AddHandler rbtPolynomial.Click, AddressOf rbtPolynomial_Click
                mPanel.Controls.AddRange({lblMethod, rbtFractional, rbtPolynomial, lblOrder, nudOrder, lblNumberOfMeasurements, nudNumberOfMeasurements})
            End If

            chkPerformXyCalibration = New CheckBox With {.Text = "Perform XY calibration", .Checked = True, .AutoSize = True, .Location = New Point(8, 34)}
            chkLightCompensation = New CheckBox With {.Text = "Light compensation", .Checked = True, .AutoSize = True, .Location = New Point(200, 34)}

            ' The circle grid: a list of targets, or the spacing and layout of a single user target
            ' (XyCalibrationTargets puts one set or the other on the panel).
            lblCircleGrid = NewLabel("Circle spacing (mm)", New Point(8, 62), 150)
            ' The combo box and the single-target spacing controls sit at the same spot; only the
            ' combo box is added to the panel here.
            cmbCircleGrid = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70, .Location = New Point(160, 62)}
            lblCircleSpacing = NewLabel("Spacing", New Point(160, 62), 50)
            nudCircleSpacing = New NumericUpDown With {.Minimum = 0.1D, .Maximum = 100, .DecimalPlaces = 2, .Value = 3.2D, .Width = 55, .Location = New Point(210, 62)}
            lblColumnCount = NewLabel("Cols", New Point(270, 62), 32)
            nudColumnCount = New NumericUpDown With {.Minimum = 1, .Maximum = 100, .Value = 11, .Width = 45, .Location = New Point(302, 62)}
            lblRowCount = NewLabel("Rows", New Point(352, 62), 36)
            nudRowCount = New NumericUpDown With {.Minimum = 1, .Maximum = 100, .Value = 9, .Width = 45, .Location = New Point(388, 62)}

            lblFieldOfView = NewLabel("Field of view (mm)", New Point(8, 90), 150)
            lblFovWidth = NewLabel("W", New Point(160, 90), 18)
            ' Editable only when no XY calibration is done and the field of view is not fixed.
            ' Each change recomputes the height and the depth of field.
            nudFovWidth = New NumericUpDown With {.Minimum = 0, .Maximum = 2000, .DecimalPlaces = 3, .Width = 75, .Location = New Point(180, 90)}
            lblFovHeight = NewLabel("H", New Point(262, 90), 18)
            txtFovHeight = New TextBox With {.ReadOnly = True, .Width = 75, .Location = New Point(282, 90)}

            lblMaxDepthOfField = NewLabel("Depth of field (mm)", New Point(8, 118), 150)
            txtMaxDepthOfField = New TextBox With {.ReadOnly = True, .Width = 75, .Location = New Point(160, 118)}
            lblCameraLensFStop = NewLabel(String.Empty, New Point(245, 118), 190)

            lblCalibrationRangeLabel = NewLabel("Calibration range (± mm)", New Point(8, 146), 150)
            ' Minimum and Maximum start equal at 0.01, so the range is pinned until UpdateDof
            ' raises the maximum.
            nudCalibrationRange = New NumericUpDown2 With {.Minimum = 0.01D, .Maximum = 0.01D, .DecimalPlaces = 2, .Increment = 0.1D, .Width = 75, .Location = New Point(160, 146)}
            btnSetToMax = New Button With {.Text = "Max", .Size = New Size(50, 23), .Location = New Point(245, 145)}
            mToolTip.SetToolTip(btnSetToMax, "Use the whole depth of field.")

            mPanel.Controls.AddRange({chkPerformXyCalibration, chkLightCompensation, lblCircleGrid, cmbCircleGrid, lblFieldOfView, lblFovWidth, nudFovWidth, lblFovHeight, txtFovHeight,
                                      lblMaxDepthOfField, txtMaxDepthOfField, lblCameraLensFStop, lblCalibrationRangeLabel, nudCalibrationRange, btnSetToMax})

            ' Handlers are attached after every control exists, because the field-of-view handler
            ' reaches UpdateDof, which reads several of them.
            AddHandler chkPerformXyCalibration.Click, AddressOf chkPerformXyCalibration_Click
            AddHandler nudFovWidth.ValueChanged, AddressOf nudFovWidth_ValueChanged
            AddHandler cmbCircleGrid.SelectionChangeCommitted, AddressOf cmbCircleGrid_SelectionChangeCommitted
            AddHandler nudCalibrationRange.TextChanged, AddressOf nudCalibrationRange_TextChanged
            AddHandler btnSetToMax.Click, AddressOf btnSetToMax_Click
            ' Applies the initial enabled state of the XY-dependent controls before the panel is
            ' shown.
            UpdateControlStates()
        End Sub

        ''' <summary>The lens f-stop (e.g. "8" or "f/8"); empty when unknown, and the depth of field is then the maximum supported.</summary>
        Public Property CameraLensFStop As String
            Get
                Return mCameraLensFStop
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string, so UpdateDof can always trim and parse it.
                ' An empty value also hides the f-stop label.
                mCameraLensFStop = If(value, String.Empty)
                lblCameraLensFStop.Text = If(mCameraLensFStop.Length = 0, String.Empty, "Camera lens f-stop: " & mCameraLensFStop)
            End Set
        End Property

        ''' <summary>The projector colour, which gives the wavelength of the depth of field.</summary>
        Public Property ProjectorPatternColor As DLPProjector.PatternColorEnum
            Get
                Return mProjectorPatternColor
            End Get
            Set(ByVal value As DLPProjector.PatternColorEnum)
                mProjectorPatternColor = value
                Select Case value
                    Case DLPProjector.PatternColorEnum.TO_DRV_COLOR_RED
                        mRGBWavelength = RgbWavelength.Red
                    Case DLPProjector.PatternColorEnum.TO_DRV_COLOR_BLUE
                        mRGBWavelength = RgbWavelength.Blue
                    Case Else
                        ' Any colour other than red or blue uses the green wavelength.
                        mRGBWavelength = RgbWavelength.Green
                End Select
            End Set
        End Property

        Public Property MaximumSupportedDof As Single_w_length
            Get
                ' Nothing until it is set. UpdateDof reads the field directly, so it must be set
                ' before UpdateDof runs.
                Return If(mMaximumSupportedDof Is Nothing, Nothing, New Single_w_length(mMaximumSupportedDof))
            End Get
            Set(ByVal value As Single_w_length)
                ' Nothing is refused, and a new instance is built from the value.
                If value Is Nothing Then Throw New Exception("MaximumSupportedDof cannot be null.")
                mMaximumSupportedDof = New Single_w_length(value)
            End Set
        End Property

        ''' <summary>True when the field of view is given and cannot be edited.</summary>
        Public Property FixedFov As Boolean
            Get
                Return mFixedFov
            End Get
            Set(ByVal value As Boolean)
                mFixedFov = value
                ' The control states are refreshed at once, so a fixed field of view locks its
                ' width box even with XY calibration off.
                UpdateControlStates()
            End Set
        End Property

        Public Property SupportsXyCalibration As Boolean
            Get
                Return mSupportsXyCalibration
            End Get
            Set(ByVal value As Boolean)
                mSupportsXyCalibration = value
                UpdateControlStates()
            End Set
        End Property

        Public ReadOnly Property PerformXyCalibration As Boolean
            Get
                Return chkPerformXyCalibration.Checked
            End Get
        End Property

        ''' <summary>The light compensation is measured before, and only with, the XY calibration.</summary>
        Public ReadOnly Property PerformLightCompensation As Boolean
            Get
                ' Unchecking XY calibration turns this off even while the light compensation box
                ' stays checked.
                Return chkPerformXyCalibration.Checked AndAlso chkLightCompensation.Checked
            End Get
        End Property

        ''' <summary>
        ''' The depth of field: the maximum supported, or less where the lens f-stop N and the
        ''' wavelength λ give less (4·λ·N² + 2·N·c, c being one pixel of the field of view). The
        ''' calibration range may then go up to half of it.
        ''' </summary>
        Public Sub UpdateDof()
            ' The maximum supported depth of field stays unless the lens data gives a smaller one.
            Dim Dof As Double = mMaximumSupportedDof.val_as(units.length.millimeter)
            Dim FStop As Single
            ' A leading "f", "F" or "/" is trimmed, so "f/8" parses as 8. The formula is used only
            ' when the f-stop is positive and both the field-of-view width and the camera width
            ' are positive.
            If Single.TryParse(mCameraLensFStop.TrimStart("f"c, "F"c, "/"c), FStop) AndAlso FStop > 0 AndAlso nudFovWidth.Value > 0 AndAlso CameraResolution.Width > 0 Then
                ' The wavelength enum's integer value, scaled by 10^-6, enters the formula in the
                ' same millimetre terms as the pixel size.
                Dim Wavelength As Double = CInt(mRGBWavelength) * 0.000001
                ' The size of one pixel in millimetres: the field-of-view width divided by the
                ' camera's pixel width.
                Dim Pixel As Double = nudFovWidth.Value / CameraResolution.Width
                Dof = Math.Min(Dof, 4 * Wavelength * FStop * FStop + 2 * FStop * Pixel)
            End If
            txtMaxDepthOfField.Text = Dof.ToString("F2")
            ' A range that was at its maximum follows the new maximum; any other value is left as
            ' the user set it.
            Dim WasAtMaximum As Boolean = nudCalibrationRange.Value >= nudCalibrationRange.Maximum
            ' Half the depth of field, rounded down to 0.01 mm and never below the minimum. For
            ' example, 3.457 mm gives Floor(172.85) / 100 = 1.72.
            nudCalibrationRange.Maximum = Math.Max(nudCalibrationRange.Minimum, Math.Floor(CDec(Dof) * 50D) / 100D)
            If WasAtMaximum Then nudCalibrationRange.Value = nudCalibrationRange.Maximum
            btnSetToMax.Enabled = nudCalibrationRange.Value < nudCalibrationRange.Maximum

            ' Re-runs the target handler so its field-of-view limits and tooltip are refreshed.
            ' With no selection the handler would index the list at −1.
            If cmbCircleGrid.SelectedIndex >= 0 Then cmbCircleGrid_SelectionChangeCommitted(cmbCircleGrid, EventArgs.Empty)
        End Sub

        Private Sub UpdateControlStates()
            chkPerformXyCalibration.Enabled = mSupportsXyCalibration
            If Not mSupportsXyCalibration Then chkPerformXyCalibration.Checked = False
            ' The light compensation and circle-grid controls follow the XY check box, which is
            ' forced off when XY calibration is unsupported.
            Dim Xy As Boolean = chkPerformXyCalibration.Checked
            chkLightCompensation.Enabled = Xy
            For Each Item As Control In New Control() {cmbCircleGrid, nudCircleSpacing, nudColumnCount, nudRowCount}
                Item.Enabled = Xy
            Next
            ' With an XY calibration the field of view is measured.
            nudFovWidth.Enabled = Not Xy AndAlso Not mFixedFov
        End Sub

        ''' <summary>
        ''' The fractional method has no order, so the order box is disabled.
        ''' </summary>
        Private Sub rbtFractional_Click(ByVal sender As Object, ByVal e As EventArgs)
            nudOrder.Enabled = False
        End Sub

        Private Sub rbtPolynomial_Click(ByVal sender As Object, ByVal e As EventArgs)
            nudOrder.Enabled = True
        End Sub

        Private Sub chkPerformXyCalibration_Click(ByVal sender As Object, ByVal e As EventArgs)
            UpdateControlStates()
        End Sub

        Private Sub nudFovWidth_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' The height keeps the camera's aspect ratio. For example, a 40 mm width on a 1000 x
            ' 800 sensor shows 32.000. It is skipped when the camera width is zero, which would
            ' divide by zero.
            If CameraResolution.Width > 0 Then
                txtFovHeight.Text = (nudFovWidth.Value * CameraResolution.Height / CameraResolution.Width).ToString("F3")
            End If
            ' The pixel size depends on the width, so the depth of field and the range maximum are
            ' recomputed.
            UpdateDof()
        End Sub

        ''' <summary>Shows the fields of view the chosen target suits.</summary>
        Private Sub cmbCircleGrid_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
            ' Requires a selection; UpdateDof calls this only when SelectedIndex is 0 or more.
            Dim Target As XyCalibrationTarget = mXyCalibrationTargets(cmbCircleGrid.SelectedIndex)
            MinimumFieldOfView = Target.MinFov
            MaximumFieldOfView = Target.MaxFov
            Dim MinMm As SizeF = MinimumFieldOfView.val_as(units.length.millimeter)
            Dim MaxMm As SizeF = MaximumFieldOfView.val_as(units.length.millimeter)
            mToolTip.SetToolTip(cmbCircleGrid, "For fields of view from " & MinMm.Width & " x " & MinMm.Height & " mm to " & MaxMm.Width & " x " & MaxMm.Height & " mm")
        End Sub

        Private Sub nudCalibrationRange_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Range As Decimal
            ' Reacts to typed text before it is committed. Text that does not parse leaves Max
            ' enabled, so the user can still reset the value.
            btnSetToMax.Enabled = Not Decimal.TryParse(nudCalibrationRange.Text, Range) OrElse Range < nudCalibrationRange.Maximum
        End Sub

        Private Sub btnSetToMax_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Setting Value directly does not depend on the text handler, so the button is
            ' disabled here.
            nudCalibrationRange.Value = nudCalibrationRange.Maximum
            btnSetToMax.Enabled = False
        End Sub
    End Class

    Partial Public Class Setup2
        ''' <summary>
        ''' Converts between the camera's ShutterSpeed and the percent shown: percent = shutter /
        ''' factor, and shutter = percent × factor.
        ''' </summary>
        Private mScaleFactor As Single
        ''' <summary>
        ''' While set, the value handlers neither write the camera nor raise events, so values set
        ''' from code are not echoed back to the camera.
        ''' </summary>
        Private mUpdating As Boolean
        ''' <summary>
        ''' The offset controls are visible by default; the outer AlignmentGridVerticalOffsetVisible
        ''' property sets this.
        ''' </summary>
        Private mAlignmentGridVerticalOffsetVisible As Boolean = True

        Public Sub New()
            CameraResolution = DriverMgr.singleton().drv_camera().resolution
            mScaleFactor = frmCameraControl.BrightnessParameter_ScaleFactor

            Dim lblInfo As Label = NewLabel("Focus the camera and the projector on the part and align the projector with the grid.", New Point(8, 4), 430)
            lblInfo.Height = 32
            lblMotionSettleTime = NewLabel("Motion settle time (ms)", New Point(8, 40), 180)
            ' Settle time ranges from 0 to 10000 ms, in steps of 50, starting at 250.
            nudMotionSettleTime = New NumericUpDown With {.Maximum = 10000, .Increment = 50, .Value = 250, .Width = 70, .Location = New Point(190, 40)}
            lblGain = NewLabel("Gain (%)", New Point(8, 68), 180)
            nudGain = New NumericUpDown With {.DecimalPlaces = 1, .Width = 70, .Location = New Point(190, 68)}
            ' The track bars count tenths of a percent, from 0 to 1000 for 0 to 100 %.
            tbarGain = New TrackBar With {.Maximum = 1000, .TickStyle = TickStyle.None, .Size = New Size(170, 45), .Location = New Point(266, 66)}
            lblExposure = NewLabel("Exposure (%)", New Point(8, 108), 180)
            nudExposure = New NumericUpDown With {.DecimalPlaces = 2, .Width = 70, .Location = New Point(190, 108)}
            tbarExposure = New TrackBar With {.Maximum = 1000, .TickStyle = TickStyle.None, .Size = New Size(170, 45), .Location = New Point(266, 106)}
            chkFullZoom = New CheckBox With {.Text = "Zoom 100 %", .Size = New Size(120, 21), .Location = New Point(190, 148)}
            lblAlignmentGridVerticalOffset = NewLabel("Alignment grid offset (pixels)", New Point(8, 176), 180)
            nudAlignmentGridVerticalOffset = New NumericUpDown With {.Minimum = -1000, .Maximum = 1000, .Width = 70, .Location = New Point(190, 176)}
            mPanel.Controls.AddRange({lblInfo, lblMotionSettleTime, nudMotionSettleTime, lblGain, nudGain, tbarGain, lblExposure, nudExposure, tbarExposure,
                                      chkFullZoom, lblAlignmentGridVerticalOffset, nudAlignmentGridVerticalOffset})
            ' The gain is offered where the camera control window offers it (with the internal licence).
            For Each GainControl As Control In New Control() {lblGain, nudGain, tbarGain}
                ' Without the internal licence, the gain controls are hidden but still built, so
                ' the handlers and the initial read stay the same.
                GainControl.Visible = VelmeRel.License.LicenseCheck.VelmeRel_Internal_License()
            Next
            ' The track bars stay behind the controls they overlap.
            tbarGain.SendToBack()
            tbarExposure.SendToBack()

            ' The camera's settings as they are, within the 0 - 100 % of the controls.
            mUpdating = True
            ' The camera gain is clamped to 0 .. 100 and rounded to the box's one decimal place,
            ' so an out-of-range camera value does not make the box throw.
            Dim Gain As Decimal = CDec(DriverMgr.singleton().drv_camera().global_properties("Gain").val)
            nudGain.Value = Math.Min(100D, Math.Max(0D, Math.Round(Gain, 1)))
            tbarGain.Value = CInt(nudGain.Value * 10)
            mUpdating = False
            ' The exposure is the shutter speed divided by the scale factor, clamped to 0 .. 100
            ' before the range check in the Exposure setter.
            Dim Exposure As Single = CSng(CDbl(DriverMgr.singleton().drv_camera().global_properties("ShutterSpeed").val) / mScaleFactor)
            Me.Exposure = Math.Min(100.0F, Math.Max(0.0F, Exposure))

            ' Handlers are attached after the initial values are loaded, so the load does not
            ' write the camera back.
            AddHandler nudGain.ValueChanged, AddressOf nudGain_ValueChanged
            AddHandler tbarGain.Scroll, AddressOf tbarGain_Scroll
            AddHandler nudExposure.ValueChanged, AddressOf nudExposure_ValueChanged
            AddHandler tbarExposure.Scroll, AddressOf tbarExposure_Scroll
            AddHandler chkFullZoom.CheckedChanged, AddressOf chkFullZoom_CheckedChanged
            AddHandler nudAlignmentGridVerticalOffset.ValueChanged, AddressOf nudAlignmentGridVerticalOffset_ValueChanged
        End Sub

        Public ReadOnly Property MotionSettleTime As Single_w_time
            Get
                ' The box holds milliseconds.
                Return New Single_w_time(CSng(nudMotionSettleTime.Value), units.time.millisecond)
            End Get
        End Property

        ''' <summary>The exposure shown, in percent (setting it does not write the camera).</summary>
        Public Property Exposure As Single
            Get
                Return CSng(nudExposure.Value)
            End Get
            Set(ByVal value As Single)
                ' Values outside 0 .. 100 are refused, because the box and the track bar cannot
                ' hold them.
                If value < 0 Or value > 100 Then Throw New Exception("Invalid 'Exposure': Allowable range is 0.0 - 100.0")
                mUpdating = True
                nudExposure.Value = Math.Round(CDec(value), 2)
                ' The track bar gets tenths, with CInt's rounding. For example, 37.25 % gives
                ' 372.5 and then 372.
                tbarExposure.Value = CInt(value * 10)
                mUpdating = False
            End Set
        End Property

        Public Property AlignmentGridVerticalOffsetVisible As Boolean
            Get
                Return mAlignmentGridVerticalOffsetVisible
            End Get
            Set(ByVal value As Boolean)
                mAlignmentGridVerticalOffsetVisible = value
                ' The label and the box are shown and hidden together.
                lblAlignmentGridVerticalOffset.Visible = value
                nudAlignmentGridVerticalOffset.Visible = value
            End Set
        End Property

        Private Sub nudGain_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            If mUpdating Then Return
            ' The track bar follows the box. The camera is written only here, so a change from the
            ' track bar reaches the camera through this handler.
            tbarGain.Value = CInt(nudGain.Value * 10)
            DriverMgr.singleton().drv_camera().global_properties("Gain").set(CSng(nudGain.Value))
            RaiseEvent GainChanged(Me, CSng(nudGain.Value))
        End Sub

        Private Sub tbarGain_Scroll(ByVal sender As Object, ByVal e As EventArgs)
            ' Setting the box raises its ValueChanged, which writes the camera and raises
            ' GainChanged.
            nudGain.Value = tbarGain.Value / 10D
        End Sub

        Private Sub nudExposure_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            If mUpdating Then Return
            tbarExposure.Value = CInt(nudExposure.Value * 10)
            ' The percent is converted back to the camera's shutter units with the same factor
            ' used when reading it.
            DriverMgr.singleton().drv_camera().global_properties("ShutterSpeed").set(CSng(nudExposure.Value) * mScaleFactor)
            RaiseEvent ExposureChanged(Me, CSng(nudExposure.Value))
        End Sub

        Private Sub tbarExposure_Scroll(ByVal sender As Object, ByVal e As EventArgs)
            ' As with gain, the box's handler does the camera write.
            nudExposure.Value = tbarExposure.Value / 10D
        End Sub

        Private Sub chkFullZoom_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Checked means 100 % zoom; unchecked asks the host to fit the image.
            RaiseEvent ChangeZoom(Me, If(chkFullZoom.Checked, ZoomValue.Zoom100, ZoomValue.ZoomToFit))
        End Sub

        Private Sub nudAlignmentGridVerticalOffset_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' The offset is sent in whole pixels, between −1000 and 1000.
            RaiseEvent UpdateAlignmentGridVerticalOffset(Me, CInt(nudAlignmentGridVerticalOffset.Value))
        End Sub
    End Class

#End Region

End Class
