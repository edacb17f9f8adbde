' Holds event handlers and nested helper types of the main MDI window that connect menu items, key
' presses and child forms to camera acquisition and lens control. A wafer indicator form drives
' the inspection-image window by section index, and closing it tears both down. F12 starts an
' acquisition on whichever camera form exists, unless a thermal profile or analysis run is active.
' Two nested dialogs collect operator input: one holds a projector standby with a countdown-locked
' Resume button, and the other picks a lens controller type and a pair of COM ports. The shared
' metadata function turns the current lens controller and its preset into name/value overrides.
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports Velmerel.StudioControls
Imports VelmeRel.Graphing.OpenGL.VB
Imports VelmeRel.LensController
Imports VelmeRel.Modbus
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel.MotionSystems.Misumi
Imports VelmeRel.MotionSystems.Mimelia
Imports VelmeRel.PortIO
Imports VelmeRel.Utility.CS.SortingContainers
Imports VelmeRel.TemperatureControllers
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility.VB
Imports VelmeRel.Timing
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate
Imports Basler.Pylon
Imports Atalasoft.dotImage.WinControls
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Processing
Imports HeaterController
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the inspection-image window at the tab that matches the clicked wafer section. The
    ''' section index is used directly as the tab index, so sections and tabs must be numbered the
    ''' same way.
    ''' </summary>
    Private Sub mfrmWaferIndicator_SectionMouseClick(sender As Object, SectionIndex As Int32)
        mIsmInspectionImages.Visible = True
        mIsmInspectionImages.Show()
        mIsmInspectionImages.SelectedTab = SectionIndex
        mIsmInspectionImages.BringToFront()
    End Sub


    ''' <summary>
    ''' Detaches both handlers before disposing, so the closed indicator no longer calls back into
    ''' this form. The inspection-image window is closed and disposed as well, so it lives only as
    ''' long as the wafer indicator.
    ''' </summary>
    Private Sub mfrmWaferIndicator_FormClosed(sender As Object, e As FormClosedEventArgs)
        Dim mUserControl = mfrmWaferIndicator.WaferIndicator
        RemoveHandler mfrmWaferIndicator.WaferIndicator.SectionMouseClick, AddressOf mfrmWaferIndicator_SectionMouseClick
        RemoveHandler mfrmWaferIndicator.FormClosed, AddressOf mfrmWaferIndicator_FormClosed
        mUserControl.Dispose()

        mIsmInspectionImages.Close()
        mIsmInspectionImages.Dispose()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As System.Windows.Forms.Keys) As Boolean
        ' F12 capture is handled only while no acquisition and no thermal profile is in progress.
        ' Otherwise every key takes normal processing.
        If (VelmeRel.Engine.ThermalProfiler.singleton().IsRunning = True) Or (AnalysisEngine.singleton().state = AnalysisEngine.State_t.RUNNING) Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        ' Forms are tried in a fixed order: shadow-moire camera first, then DFP, then DIC. Only
        ' the first one that exists acquires. Returning True marks the key as handled, so F12 goes
        ' no further.
        If keyData = Keys.F12 Then
            If myCameraForm IsNot Nothing Then
                myCameraForm.Activate()
                ' Standard STSM equipment, or simulated ISM, takes the indexed ISM acquisition
                ' path; any other equipment takes a plain single acquisition.
                If AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.STSM_STANDARD Or Globals.Singleton.SimulateISM Then
                    myCameraForm.IsmAcquire(IsmAcquisitionIndex)
                Else
                    myCameraForm.Acquire(frmCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                End If
                Return True
            ElseIf myDFPCameraForm IsNot Nothing Then
                myDFPCameraForm.Activate()
                myDFPCameraForm.Acquire(frmDFPCamera.SpecializedPartTrackingFunctionValue.DoNothing)
                Return True
            ElseIf myDICCameraForm IsNot Nothing Then
                myDICCameraForm.Activate()
                myDICCameraForm.Acquire()
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Works as a three-way toggle. A hidden window is shown, the active window is hidden, and a
    ''' visible but inactive window is brought forward.
    ''' </summary>
    Private Sub tsmiScanningCamera_Click(sender As Object, e As EventArgs)
        If Not Globals.Singleton.ScanningCamera.Visible Then
            Globals.Singleton.ScanningCamera.Show()
        Else
            If Me.ActiveMdiChild Is Globals.Singleton.ScanningCamera Then
                Globals.Singleton.ScanningCamera.Hide()
            Else
                Globals.Singleton.ScanningCamera.Activate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches the scanning light off as soon as the grab is captured. DoEvents then lets pending
    ''' messages run, so the UI reflects the change before the busy indicator appears.
    ''' </summary>
    Private Sub ScanningCamera_ScanGrabCaptured(sender As Object)
        Globals.Singleton.Ttsm_Plc.ScanningLight = False
        System.Windows.Forms.Application.DoEvents()

        ' Centres the indicator in the client area. For example, an 800x600 client and a 200x100
        ' indicator give the point (300, 250).
        Globals.Singleton.ScanningCamera.ScanningIndicator.Location = New Drawing.Point(Me.ClientSize.Width / 2 - Globals.Singleton.ScanningCamera.ScanningIndicator.Width / 2,
                                                                                        Me.ClientSize.Height / 2 - Globals.Singleton.ScanningCamera.ScanningIndicator.Height / 2)
        Globals.Singleton.ScanningCamera.ScanningIndicator.Visible = True
        Globals.Singleton.ScanningCamera.ScanningIndicator.BringToFront()
        Globals.Singleton.ScanningCamera.ScanningIndicator.Refresh()
        ' The main form stays disabled, so it ignores user input until something sets Enabled back
        ' to True.
        Me.Enabled = False

    End Sub
    ''' <summary>
    ''' A modal standby prompt whose OK button reads Resume and whose Cancel button reads Quit.
    ''' Resume can be held disabled for a number of seconds after the dialog opens, with a countdown
    ''' shown on the button.
    ''' </summary>
    Private Class DfpProjectorStandbyDialog : Inherits OkCancelDialog
        Private lblInfo As Label
        Public Sub New()
            lblInfo = New Label()
            lblInfo.Text = String.Empty
            ' Shrinks the inherited dialog by 120 px. The label then takes all but the bottom 50
            ' px, which leaves room for the button panel.
            Me.ClientSize = New Size(Me.ClientSize.Width, Me.ClientSize.Height - 120)
            Me.Controls.Add(lblInfo)
            lblInfo.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - 50)
            lblInfo.TextAlign = Drawing.ContentAlignment.MiddleCenter
            OK_Button.BackColor = System.Drawing.Color.LightGreen
            OK_Button.Text = "Resume"
            Cancel_Button.BackColor = System.Drawing.Color.Red
            Cancel_Button.Text = "Quit"
            ' Widens the button panel to span the client width, keeping the same margin on both
            ' sides. For example, a client 300 wide with the panel right edge at 290 and width 150
            ' gives margin 10, new width 280 and deltaW 130. The panel's left edge moves by
            ' deltaW, and OK grows by about 65, with Cancel matched to it.
            Dim mExtraSpace As Integer = Me.ClientSize.Width - TableLayoutPanel1.Right
            Dim mOldPanelWidth As Integer = TableLayoutPanel1.Width
            TableLayoutPanel1.Width += Me.ClientSize.Width - mOldPanelWidth - (mExtraSpace * 2)
            Dim deltaW As Integer = TableLayoutPanel1.Width - mOldPanelWidth
            TableLayoutPanel1.Left -= deltaW
            OK_Button.Width += deltaW / 2
            Cancel_Button.Width = OK_Button.Width
            mResumeDisabledTimer = New System.Windows.Forms.Timer
            AddHandler mResumeDisabledTimer.Tick, AddressOf mResumeDisabledTimer_Tick
            mResumeDisabledTimer.Interval = 1000
        End Sub
        ''' <summary>
        ''' Stops the timer and unhooks its handler before disposal, so no tick can reach a disposed
        ''' button.
        ''' </summary>
        Protected Overrides Sub Dispose(Disposing As Boolean)
            mResumeDisabledTimer.Enabled = False
            RemoveHandler mResumeDisabledTimer.Tick, AddressOf mResumeDisabledTimer_Tick
            If Disposing Then mResumeDisabledTimer.Dispose()
            MyBase.Dispose(Disposing)
        End Sub
        Private mResumeDisabledTime As Integer
        ''' <summary>
        ''' Counted in whole seconds, because the timer ticks once per second. The setter rejects
        ''' values below 5. While the value is left at 0, ShowDialog does not lock Resume.
        ''' </summary>
        Public Property ResumeDisabledTime As Integer
            Get
                Return mResumeDisabledTime
            End Get
            Set(value As Integer)
                If value < 5 Then Throw New Exception("ResumeDisabledTime cannot be less than 5.")
                mResumeDisabledTime = value
            End Set
        End Property
        Private TickCount As Integer
        Private mResumeDisabledTimer As System.Windows.Forms.Timer
        ''' <summary>
        ''' The countdown is decremented once per tick. With a time of 5, ShowDialog shows "Can
        ''' Resume in 5", ticks 1 to 4 show 4 down to 1, and tick 5 (TickCount 5 &gt; 4) stops the
        ''' timer and enables a bold Resume button.
        ''' </summary>
        Private Sub mResumeDisabledTimer_Tick(sender As Object, e As EventArgs)
            If mResumeDisabledTimer.Enabled Then
                TickCount += 1
                If TickCount > mResumeDisabledTime - 1 Then
                    mResumeDisabledTimer.Enabled = False
                    OK_Button.Text = "Resume"
                    OK_Button.Enabled = True
                    OK_Button.Font = New Font(OK_Button.Font.FontFamily, OK_Button.Font.Size, FontStyle.Bold)
                Else
                    OK_Button.Text = "Can Resume in " & mResumeDisabledTime - TickCount
                End If
            End If
        End Sub
        Public Property Info As String
            Get
                Return lblInfo.Text
            End Get
            Set(value As String)
                lblInfo.Text = value
            End Set
        End Property
        ''' <summary>
        ''' Info must be set first, because an empty message is refused. A positive
        ''' ResumeDisabledTime disables OK and starts the countdown before the modal loop begins. A
        ''' Nothing owner falls back to the ownerless base overload.
        ''' </summary>
        Public Overloads Function ShowDialog(owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
            If String.IsNullOrWhiteSpace(lblInfo.Text) Then Throw New Exception("Info property must be assigned before calling ShowDialog.")
            If mResumeDisabledTime > 0 Then
                OK_Button.Enabled = False
                OK_Button.Text = "Can Resume in " & mResumeDisabledTime
                mResumeDisabledTimer.Enabled = True
            End If

            If owner IsNot Nothing Then
                Return MyBase.ShowDialog(owner)
            Else
                Return MyBase.ShowDialog()
            End If
        End Function
        Public Overloads Function ShowDialog() As System.Windows.Forms.DialogResult
            Return Me.ShowDialog(Nothing)
        End Function
    End Class

    Private Class InvalidLensControllerDescription : Inherits Exception
        Private mDescripton As String
        Public ReadOnly Property Descripton As String
            Get
                Return mDescripton
            End Get
        End Property
        Public Sub New(Descripton As String)
            mDescripton = Descripton
        End Sub
    End Class

    Private Class LensControllerNotFoundException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Private Class LensControllerConnectionException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Private Class UnsupportedLensControllerVendorException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Lets the operator choose between two lens controller types. For the Birger type, it also
    ''' collects two distinct-by-default COM ports for the left and right controllers. The choice
    ''' can be read from the properties after the dialog returns.
    ''' </summary>
    Private Class frmDic3LensControllerSelectorDialog : Inherits OkCancelDialog
        Private rbtBirgerLensController As RadioButton
        Private rbtAkroLensController As RadioButton
        Private lblLeftComPort As Label
        Private cmbLeftComPort As ComboBox
        Private lblRightComPort As Label
        Private cmbRightComPort As ComboBox
        Private mTooltip As New ToolTip
        Private mPreviousControl As Control

        Public Sub New()
            MyBase.Text = "DIC3 Lens Controller Selector"
            rbtBirgerLensController = New RadioButton()
            rbtBirgerLensController.Text = "Birger"
            rbtBirgerLensController.AutoSize = True
            rbtBirgerLensController.Checked = True
            rbtBirgerLensController.Location = New Drawing.Point(30, 30)
            Me.Controls.Add(rbtBirgerLensController)
            ' The two radio buttons are mutually exclusive, so this single handler also sees the
            ' change when Velmerel is picked.
            AddHandler rbtBirgerLensController.CheckedChanged, AddressOf rbtBirgerLensController_CheckedChanged
            rbtAkroLensController = New RadioButton()
            rbtAkroLensController.Text = "Velmerel"
            rbtAkroLensController.AutoSize = True
            rbtAkroLensController.Location = New Drawing.Point(rbtBirgerLensController.Left, rbtBirgerLensController.Bottom + 16)
            Me.Controls.Add(rbtAkroLensController)
            cmbLeftComPort = New ComboBox()
            cmbLeftComPort.Width = 60
            cmbLeftComPort.DropDownStyle = ComboBoxStyle.DropDownList
            Me.Controls.Add(cmbLeftComPort)
            cmbLeftComPort.Location = New Drawing.Point(rbtBirgerLensController.Right + 30, rbtBirgerLensController.Top - 3)
            lblLeftComPort = New Label()
            lblLeftComPort.AutoSize = True
            lblLeftComPort.Text = "Left"
            Me.Controls.Add(lblLeftComPort)
            ' Centres each caption horizontally over its combo box and places it 3 px above it.
            ' The label is added first so that AutoSize has already set its size.
            lblLeftComPort.Location = New Drawing.Point(CInt(cmbLeftComPort.Left + cmbLeftComPort.Width / 2 - lblLeftComPort.Width / 2), cmbLeftComPort.Top - lblLeftComPort.Height - 3)
            cmbRightComPort = New ComboBox()
            cmbRightComPort.Width = cmbLeftComPort.Width
            cmbRightComPort.DropDownStyle = ComboBoxStyle.DropDownList
            cmbRightComPort.Location = New Drawing.Point(cmbLeftComPort.Right + 20, cmbLeftComPort.Top)
            Me.Controls.Add(cmbRightComPort)
            lblRightComPort = New Label()
            lblRightComPort.AutoSize = True
            lblRightComPort.Text = "Right"
            Me.Controls.Add(lblRightComPort)
            lblRightComPort.Location = New Drawing.Point(CInt(cmbRightComPort.Left + cmbRightComPort.Width / 2 - lblRightComPort.Width / 2), cmbRightComPort.Top - lblLeftComPort.Height - 3)
            ' Sizes the height to end 60 px below the lower radio button, which leaves space for
            ' the inherited OK/Cancel buttons.
            Me.ClientSize = New Size(Me.ClientSize.Width, rbtAkroLensController.Bottom + 60)
        End Sub

        ''' <summary>
        ''' The port labels and combos are usable only while the Birger choice is checked.
        ''' </summary>
        Private Sub rbtBirgerLensController_CheckedChanged(sender As Object, e As EventArgs)
            lblLeftComPort.Enabled = rbtBirgerLensController.Checked
            cmbLeftComPort.Enabled = rbtBirgerLensController.Checked
            lblRightComPort.Enabled = rbtBirgerLensController.Checked
            cmbRightComPort.Enabled = rbtBirgerLensController.Checked
        End Sub

        ''' <summary>
        ''' SelectedItem is set only when ShowDialog found at least two available ports. Read these
        ''' two properties only after the Birger choice was possible and accepted.
        ''' </summary>
        Public ReadOnly Property BirgerLeftLensControllerComPort As String
            Get
                Return cmbLeftComPort.SelectedItem.ToString()
            End Get
        End Property

        Public ReadOnly Property BirgerRightLensControllerComPort As String
            Get
                Return cmbRightComPort.SelectedItem.ToString()
            End Get
        End Property

        Public ReadOnly Property LensController As LensControllerValue
            Get
                If rbtBirgerLensController.Checked Then
                    Return LensControllerValue.Birger
                Else
                    Return LensControllerValue.Velmerel
                End If
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the other controller type, and locks out Birger, when fewer than two ports
        ''' are installed or fewer than two of them are available. The reason is stored in Tag for
        ''' the hover tooltip. Otherwise both lists get the same available ports, and indexes 0 and
        ''' 1 preselect two different ports.
        ''' </summary>
        Public Overloads Function ShowDialog(owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
            Dim mComPorts As List(Of String) = SerialIO.InstalledComPorts()
            If mComPorts.Count < 2 Then
                rbtAkroLensController.Checked = True
                rbtBirgerLensController.Enabled = False
                rbtBirgerLensController.Tag = "At least two available COM Ports are required."
                Return MyBase.ShowDialog(owner)
            End If
            For i As Integer = 0 To mComPorts.Count - 1
                If SerialIO.ComPortAvailable(mComPorts(i)) Then
                    cmbLeftComPort.Items.Add(mComPorts(i))
                    cmbRightComPort.Items.Add(mComPorts(i))
                End If
            Next
            If cmbLeftComPort.Items.Count < 2 Then
                rbtAkroLensController.Checked = True
                rbtBirgerLensController.Enabled = False
                rbtBirgerLensController.Tag = "At least two available COM Ports are required."
                Return MyBase.ShowDialog(owner)
            End If
            cmbLeftComPort.SelectedIndex = 0
            cmbRightComPort.SelectedIndex = 1
            Return MyBase.ShowDialog(owner)
        End Function

        Public Overloads Function ShowDialog() As System.Windows.Forms.DialogResult
            Return Me.ShowDialog(Nothing)
        End Function

        ''' <summary>
        ''' Disabled controls raise no mouse events of their own, so the form's MouseMove locates
        ''' the child under the cursor. This lets a tooltip explain the disabled Birger choice.
        ''' mPreviousControl keeps the tooltip (4 s, 20 px below) from being re-shown on every move,
        ''' and hides it once the pointer leaves.
        ''' </summary>
        Private Sub frmLensControllerSelectorDialog_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            Dim mChild As Control = CType(sender, Control).GetChildAtPoint(e.Location)
            If mChild Is Nothing Then
                If mPreviousControl IsNot Nothing Then
                    mTooltip.Hide(mPreviousControl)
                    mPreviousControl = Nothing
                End If
            ElseIf Not mChild.Enabled Then
                If mChild Is rbtBirgerLensController Then
                    If mPreviousControl IsNot mChild AndAlso mChild.Tag IsNot Nothing Then
                        mTooltip.Show(CStr(mChild.Tag), mChild, 0, 20, 4000)
                        mPreviousControl = mChild
                    End If
                ElseIf mPreviousControl IsNot Nothing Then
                    mTooltip.Hide(mPreviousControl)
                    mPreviousControl = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unhooks the radio handler before the base dispose releases the controls.
        ''' </summary>
        Protected Overrides Sub Dispose(Disposing As Boolean)
            RemoveHandler rbtBirgerLensController.CheckedChanged, AddressOf rbtBirgerLensController_CheckedChanged
            MyBase.Dispose(Disposing)
        End Sub

        Public Enum LensControllerValue As Integer
            Birger = 0
            Velmerel = 1
        End Enum
    End Class

    ''' <summary>
    ''' Builds acquisition-info overrides from the lens controller that serves the given device. DIC
    ''' controllers are refused outright. Any other unlisted value leaves lc as Nothing, which
    ''' yields an empty dictionary. The shadow-moire and DFP cameras write the same camera-lens
    ''' keys, while the projector has its own keys.
    ''' </summary>
    Public Shared Function LensControllerMetadataOverrides(ByVal LensController As EquipmentLensController) As Dictionary(Of String, String)
        Dim mOverrides As New Dictionary(Of String, String)
        Dim lc As VelmeRel.LensController.LensControl
        Dim ModelProperty, IrisProperty, ZoomProperty, FocusProperty As String
        Select Case LensController
            Case EquipmentLensController.LeftDicCamera, EquipmentLensController.RightDicCamera, EquipmentLensController.FrontDicCamera, EquipmentLensController.BackDicCamera
                Throw New Exception("LensControllerMetadataOverrides function does not support DIC Lens Controllers.")
            Case EquipmentLensController.ShadowMoireCamera
                lc = Globals.Singleton.CameraLensControl
                ModelProperty = AcquisitionInfo.PropertyName.CameraLensModel
                IrisProperty = AcquisitionInfo.PropertyName.CameraLensIris
                ZoomProperty = AcquisitionInfo.PropertyName.CameraLensZoom
                FocusProperty = AcquisitionInfo.PropertyName.CameraLensFocus
            Case EquipmentLensController.DfpCamera
                lc = Globals.Singleton.DfpCameraLensControl
                ModelProperty = AcquisitionInfo.PropertyName.CameraLensModel
                IrisProperty = AcquisitionInfo.PropertyName.CameraLensIris
                ZoomProperty = AcquisitionInfo.PropertyName.CameraLensZoom
                FocusProperty = AcquisitionInfo.PropertyName.CameraLensFocus
            Case EquipmentLensController.DfpProjector
                lc = Globals.Singleton.DfpProjectorLensControl
                ModelProperty = AcquisitionInfo.PropertyName.DfpProjectorLensModel
                IrisProperty = AcquisitionInfo.PropertyName.DfpProjectorLensIris
                ZoomProperty = AcquisitionInfo.PropertyName.DfpProjectorLensZoom
                FocusProperty = AcquisitionInfo.PropertyName.DfpProjectorLensFocus
        End Select
        ' The type checks here compare exact types, not inheritance. A plain LensControl therefore
        ' contributes nothing, and a subclass of one of the listed types gets no model entry.
        If lc Is Nothing OrElse lc.GetType Is GetType(LensControl) Then Return mOverrides
        Dim LensDescription As String
        If lc.GetType Is GetType(AkroBirgerLensControl) Then
            LensDescription = "AkroBirger " & lc.LensDescription
        ElseIf lc.GetType Is GetType(ComputarLensControl) Then
            ' Yields text shaped like "Computar <Model> (<description>)". The other two types
            ' prefix a fixed word to the description.
            LensDescription = "Computar " & CType(lc, ComputarLensControl).Model & " (" & lc.LensDescription & ")"
        ElseIf lc.GetType Is GetType(BirgerCanonEF232Control) Then
            LensDescription = "Birger " & lc.LensDescription
        End If
        If Not String.IsNullOrWhiteSpace(LensDescription) Then
            mOverrides.Add(ModelProperty, LensDescription)
        End If
        ' Without a current preset only the model entry, if any, is returned. With a preset, each
        ' of iris, zoom and focus is added only when that value is set, as text.
        Dim cp As PresetManager.Preset = lc.CurrentPreset
        If cp Is Nothing Then Return mOverrides
        If cp.Iris IsNot Nothing Then mOverrides.Add(IrisProperty, CStr(cp.Iris.Value))
        If cp.Zoom IsNot Nothing Then mOverrides.Add(ZoomProperty, CStr(cp.Zoom.Value))
        If cp.Focus IsNot Nothing Then mOverrides.Add(FocusProperty, CStr(cp.Focus.Value))
        Return mOverrides
    End Function

    ''' <summary>
    ''' Uses the same three-way show, hide or activate toggle as the scanning-camera menu item.
    ''' </summary>
    Private Sub tsmiLensControl_Click(sender As Object, e As EventArgs)
        If Not frmLensControlWindow.Visible Then
            frmLensControlWindow.Show()
        Else
            If Me.ActiveMdiChild Is frmLensControlWindow Then
                frmLensControlWindow.Hide()
            Else
                frmLensControlWindow.Activate()
            End If
        End If
    End Sub

End Class
