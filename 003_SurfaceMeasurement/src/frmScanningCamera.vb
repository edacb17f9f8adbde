' Runs a camera window that shows live frames, lets the user draw named regions over the image and
' reads data-matrix codes inside those regions on request. The form owns one PylonCamera, whose
' live frames are marshalled into an AnnotateViewer; grabs used for measurement stop live view,
' convert the raw frame bytes into an Intensity16 matrix, rotate it, and can be averaged and
' light-compensated. Regions live as annotations on one layer and are exchanged with callers as a
' named list of rectangles normalized to the viewer image size. Init must run before grabbing,
' scanning or reading and writing Regions, because it opens the camera and puts the first image
' into the viewer. Closing only hides the form, and activation switches live view and the scanning
' light on and off.
Option Explicit On

Imports Velmerel.StudioControls.AsyncControls
Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.MotionSystems
Imports VelmeRel.PartTracking.PartTracker
Imports VelmeRel.ThermalProfile.CPP.Common
Imports VelmeRel.Utility
Imports VelmeRel.Utility.VB
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls


Public Class frmScanningCamera
    Inherits Form

#Region "Declarations"

    ''' <summary>
    ''' Created hidden and never added to this form's Controls; it is exposed through
    ''' ScanningIndicator so a host container can place and show it.
    ''' </summary>
    Private mScanningIndicator As AlwaysEnabledLabel
    Private mAnnotateViewer As AnnotateViewer
    Private mPylonCamera As PylonCamera
    Private mInitialized As Boolean
    Private mContextMenuStrip As ContextMenuStrip
    Private tsmiScanSettings As ToolStripMenuItem
    Private mSettings As DatamatrixCodeReaderSettings
    Private tsmiExposureTime As ToolStripMenuItem
    Private tsmiColorSaturatedDarkPixels As ToolStripMenuItem
    Private tsmiSaveImage As ToolStripMenuItem
    Private tsmiCaptureLightCompensation As ToolStripMenuItem
    Private tsmiScan As ToolStripMenuItem
    Private mExposureTimeDialog As ExposureTimeDialog
    Private mWorkingExposureTime As Integer
    ''' <summary>
    ''' The single annotation layer that holds every region; the Regions property reads and rewrites
    ''' only this layer.
    ''' </summary>
    Private lyrRegions As LayerAnnotation
    Private mExposureTime As Integer


    Public Sub New()
        MyBase.New()
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        Text = "Scanning Camera"

        ' The live-grab handler is attached before any live view can start, so no live frame
        ' arrives unhandled.
        mPylonCamera = New PylonCamera()
        AddHandler mPylonCamera.NewLiveGrab, AddressOf mPylonCamera_NewLiveGrab
        mAnnotateViewer = New AnnotateViewer()
        mAnnotateViewer.BackColor = Color.Chartreuse
        mAnnotateViewer.Centered = True
        mAnnotateViewer.Dock = DockStyle.Fill
        mAnnotateViewer.AutoZoom = AutoZoomMode.BestFitShrinkOnly
        Me.Controls.Add(mAnnotateViewer)

        mContextMenuStrip = New ContextMenuStrip()
        AddHandler mContextMenuStrip.Opening, AddressOf mContextMenuStrip_Opening

        tsmiScan = New System.Windows.Forms.ToolStripMenuItem("Scan", Nothing, New System.EventHandler(AddressOf Me.tsmiScan_Click))
        mContextMenuStrip.Items.Add(tsmiScan)

        tsmiScanSettings = New System.Windows.Forms.ToolStripMenuItem("Scan Settings...", Nothing, New System.EventHandler(AddressOf Me.tsmiScanSettings_Click))
        mContextMenuStrip.Items.Add(tsmiScanSettings)

        tsmiExposureTime = New System.Windows.Forms.ToolStripMenuItem("Exposure Time...", Nothing, New System.EventHandler(AddressOf Me.tsmiExposureTime_Click))
        mContextMenuStrip.Items.Add(tsmiExposureTime)

        tsmiColorSaturatedDarkPixels = New System.Windows.Forms.ToolStripMenuItem("Color Saturated/Dark Pixels", Nothing, New System.EventHandler(AddressOf Me.tsmiColorSaturatedDarkPixels_Click))
        mContextMenuStrip.Items.Add(tsmiColorSaturatedDarkPixels)

        tsmiSaveImage = New System.Windows.Forms.ToolStripMenuItem("Save Image...", Nothing, New System.EventHandler(AddressOf Me.tsmiSaveImage_Click))
        mContextMenuStrip.Items.Add(tsmiSaveImage)

        tsmiCaptureLightCompensation = New System.Windows.Forms.ToolStripMenuItem("Capture Light Compensation...", Nothing, New System.EventHandler(AddressOf Me.tsmiCaptureLightCompensation_Click))
        mContextMenuStrip.Items.Add(tsmiCaptureLightCompensation)

        mExposureTimeDialog = New ExposureTimeDialog()
        AddHandler mExposureTimeDialog.ExposureTimeChanged, AddressOf mExposureTimeDialog_ExposureTimeChanged

        mAnnotateViewer.ContextMenuStrip = mContextMenuStrip

        lyrRegions = New LayerAnnotation()
        mAnnotateViewer.Annotations.Layers.Add(lyrRegions)
        ' Making this layer current means annotations drawn interactively in the viewer land in
        ' lyrRegions and are therefore returned by Regions.
        mAnnotateViewer.Annotations.CurrentLayer = lyrRegions

        mSettings = New DatamatrixCodeReaderSettings()

        mScanningIndicator = New VelmeRel.Controls.AlwaysEnabledLabel
        mScanningIndicator.Font = New System.Drawing.Font(mScanningIndicator.Font.FontFamily, 36)
        mScanningIndicator.AutoSize = True
        mScanningIndicator.Padding = New System.Windows.Forms.Padding(0, 0, 0, 8)
        mScanningIndicator.Visible = False
        mScanningIndicator.Text = "Scanning Codes..."

    End Sub


#End Region

#Region "Initialization"

    ''' <summary>
    ''' Only the first call does any work; later calls are ignored until ShutDown clears
    ''' mInitialized. The dialog minimum is set before the maximum, which the dialog's setters
    ''' require because each rejects a value that does not leave the minimum below the maximum. With
    ''' a camera maximum of 1,000,000, the dialog maximum becomes 5,000.
    ''' </summary>
    Public Sub Init(ByVal CameraModelOrSerialNumber As String)
        If Not mInitialized Then
            mPylonCamera.Init(False, CameraModelOrSerialNumber, Rectangle.Empty, True, False)
            mExposureTimeDialog.MinimumExposure = mPylonCamera.MiniumExposureTime
            mExposureTimeDialog.MaximumExposure = CInt(mPylonCamera.MaxiumExposureTime * 0.005)

            ' The window opens at a quarter of the sensor size, for example 612 by 512 for a 2448
            ' by 2048 sensor; the viewer then shrinks the image to fit.
            Me.ClientSize = New Size(CInt(mPylonCamera.CameraResolution.Width * 0.25), CInt(mPylonCamera.CameraResolution.Height * 0.25))

            ' Loads an initial still into the viewer so the Regions getter and setter have an
            ' image size to normalize against before the first live frame arrives.
            mAnnotateViewer.Image = AtalaImage.FromBitmap(CType(Grab(), VelmeRel.Algorithms.Matrix16).make_bitmap)

            mInitialized = True
        End If
    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mInitialized
        End Get
    End Property

    ''' <summary>
    ''' Closes the camera and clears the flag so a later Init opens it again; calling it when not
    ''' initialized does nothing.
    ''' </summary>
    Public Sub ShutDown()
        If mInitialized Then
            mPylonCamera.ShutDown()
            mInitialized = False
        End If
    End Sub

#End Region

#Region "Scan Settings"

    ''' <summary>
    ''' The dialog is handed the current settings; only when it closes with OK is its Settings value
    ''' taken back into mSettings. The dialog is disposed in both cases.
    ''' </summary>
    Private Sub tsmiScanSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim frmDatamatrixCodeReaderSettingsDialog As New VelmeRel.PartTracking.PartTracker.frmDatamatrixCodeReaderSettingsDialog
        frmDatamatrixCodeReaderSettingsDialog.DatamatrixCodeReaderSettingsGui.Settings = mSettings

        If frmDatamatrixCodeReaderSettingsDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            mSettings = frmDatamatrixCodeReaderSettingsDialog.DatamatrixCodeReaderSettingsGui.Settings
        End If
        frmDatamatrixCodeReaderSettingsDialog.Dispose()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The getter returns a new instance built from mSettings rather than the field itself, and the
    ''' setter stores a new instance built from the value. Nothing resets the settings to a
    ''' default-constructed object.
    ''' </summary>
    Public Property ScanSettings() As DatamatrixCodeReaderSettings
        Get
            Return New DatamatrixCodeReaderSettings(mSettings)
        End Get
        Set(ByVal value As DatamatrixCodeReaderSettings)
            If value Is Nothing Then
                mSettings = New DatamatrixCodeReaderSettings()
            Else
                mSettings = New DatamatrixCodeReaderSettings(value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter converts every annotation on the layer to a rectangle normalized against the
    ''' current viewer image size. The setter reconciles by name: with A and B on the layer and B
    ''' and C passed in, A is removed, C is created, and B keeps its current geometry even if the
    ''' incoming B differs. Nothing or an empty list clears all regions, while a list that is not
    ''' named throws.
    ''' </summary>
    Public Property Regions() As NormalizedRectangleWithShapeList
        Get
            Dim theList As NormalizedRectangleWithShapeList = New NormalizedRectangleWithShapeList(True)
            For Each theAnnotationUI As AnnotationUI In lyrRegions.Items
                theList.Add(VelmeRel.AtalasoftSupport.Utility.NormalizedAnnotation(theAnnotationUI, mAnnotateViewer.Image.Size))
            Next

            Return theList
        End Get
        Set(ByVal value As NormalizedRectangleWithShapeList)
            If value Is Nothing OrElse value.Count = 0 Then
                lyrRegions.Items.Clear()
            Else
                If Not value.NamedList Then
                    Throw New Exception("'Regions' must be a named list.")
                Else
                    ' Names from the incoming list and from the layer; the two Except calls give
                    ' the names to delete and the names to add.
                    Dim coll1 As List(Of String) = (From x As IWithShape In value Select x.Name).ToList
                    Dim coll2 As List(Of String) = (From x As AnnotationUI In lyrRegions.Items Select x.Name).ToList
                    Dim kill As List(Of String) = coll2.Except(coll1).ToList
                    Dim create As List(Of String) = coll1.Except(coll2).ToList


                    For Each name As String In kill
                        Dim theAnnotationUI As AnnotationUI = (From x As AnnotationUI In lyrRegions.Items
                                                               Where x.Name = name).FirstOrDefault
                        If theAnnotationUI IsNot Nothing Then
                            lyrRegions.Items.Remove(theAnnotationUI)
                        End If
                    Next

                    For Each name As String In create
                        Dim n As NormalizedRectangleWithShape = CType((From x As IWithShape In value
                                                                       Where x.Name = name).FirstOrDefault, NormalizedRectangleWithShape)
                        ' New regions are scaled against the viewer image size, the same size the
                        ' getter normalizes against, so a round trip returns the same values.
                        Dim rect As RectangleF = n.AbsoluteRectangleF(New SizeF(mAnnotateViewer.Image.Width, CType(mAnnotateViewer.Image.Height, Single)))
                        ' Regions whose scaled width or height is zero are skipped, which also
                        ' keeps AddRegion from throwing on an empty rectangle.
                        If Not (rect.Width = 0 OrElse rect.Height = 0) Then
                            Me.AddRegion(n.Name, n.Shape, rect)
                        End If
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the annotation type that matches the shape, locks it so it cannot be rotated or
    ''' mirrored, styles it with an aqua outline, a transparent fill and a 36-point label carrying
    ''' the region name, then places it at the given image-pixel rectangle on the regions layer.
    ''' </summary>
    Private Sub AddRegion(ByVal Name As String, ByVal theShape As Shape, ByVal Rectangle As RectangleF)
        If Rectangle.IsEmpty Then
            Throw New Exception("Rectangle cannot be empty.")
        End If

        Dim theAnnotationUI As AnnotationUI = Nothing

        Select Case theShape
            Case Shape.Rectangle
                theAnnotationUI = New TelrovexRectangleAnnotation()
            Case Shape.Ellipse
                theAnnotationUI = New TelrovexEllipseAnnotation()
            Case Shape.RoundRectangle
                theAnnotationUI = New TelrovexRoundRectangleAnnotation()
            Case Shape.Diamond
                theAnnotationUI = New TelrovexDiamondAnnotation()
            Case Shape.Triangle
                theAnnotationUI = New TelrovexTriangleAnnotation()
        End Select


        theAnnotationUI.Name = Name

        theAnnotationUI.Security = New AnnotationLock()
        theAnnotationUI.CanRotate = False
        theAnnotationUI.CanMirror = False

        Dim telrovexData As TelrovexAnnotationData
        ' The annotation's data is accessed as TelrovexAnnotationData so the outline, fill and
        ' label collection can be set.
        telrovexData = theAnnotationUI.Data

        telrovexData.Outline = New AnnotationPen(Color.Aqua)
        telrovexData.Fill = VelmeRel.dotAnnotateExtensions.Utility.TransparentBrush
        telrovexData.Labels.Add(New VelmeRel.dotAnnotateExtensions.AnnotationLabel(Color.Aqua))
        ' Labels(0) is the label added on the line above, since the data object was just created.
        telrovexData.Labels(0).Text = Name
        telrovexData.Labels(0).Font = New Font(telrovexData.Labels(0).Font.FontFamily, 36, FontStyle.Regular)

        theAnnotationUI.Location = Rectangle.Location
        theAnnotationUI.Size = Rectangle.Size

        lyrRegions.Items.Add(theAnnotationUI)
    End Sub


    ''' <summary>
    ''' Passes straight through to the camera; the private Grab reads the camera's value on each
    ''' frame, so a change takes effect on the next grab.
    ''' </summary>
    Public Property Transformation() As RotateFlipType
        Get
            Return mPylonCamera.RotateFlip
        End Get
        Set(ByVal value As RotateFlipType)
            mPylonCamera.RotateFlip = value
        End Set
    End Property

    ''' <summary>
    ''' Stops live view, takes ExposureCount single frames (1 to 99), averages them with matrix_mean
    ''' and, when a compensation matrix is supplied, adds it into the average with bounded_add. For
    ''' example, a count of 4 yields one matrix that is the mean of four frames. Live view restarts
    ''' only when RestartLiveView is True, so a caller passing False must restart it itself.
    ''' </summary>
    Public Function Grab(ByVal ExposureCount As Integer, ByVal LightCompensation As Intensity16, ByVal RestartLiveView As Boolean) As Intensity16
        If ExposureCount < 1 Then
            Throw New Exception("ExposureCount cannot be less than 1.")
        End If


        If ExposureCount > 99 Then
            Throw New Exception("ExposureCount maximum is 99.")
        End If

        Dim theList As List(Of Intensity16) = New List(Of Intensity16)()
        Dim retVal As Intensity16
        mPylonCamera.StopLiveView()

        For i As Integer = 1 To ExposureCount
            theList.Add(New Intensity16(Grab()))
        Next

        If RestartLiveView Then
            mPylonCamera.StartLiveView()
        End If

        retVal = Intensity16.matrix_mean(theList)

        If LightCompensation IsNot Nothing Then
            ' The add is applied to retVal in place and retVal is returned, so the compensation is
            ' part of the result.
            CType(retVal, Matrix16).bounded_add(CType(LightCompensation, Matrix16))
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Takes one frame from the camera and turns it into an Intensity16 of sensor width by height.
    ''' For bit depths above 8, each pixel is two bytes read with BitConverter in the machine's byte
    ''' order, so a 4 by 2 sensor gives 16 bytes and 8 pixels; at 8 bits or less, the bytes are
    ''' wrapped as a byte matrix and converted.
    ''' </summary>
    Private Function Grab() As Intensity16
        Dim theBytes() As Byte
        theBytes = mPylonCamera.GrabSingleFrame(False)

        Dim theMatrix As Intensity16
        Dim currentByte As UShort
        Dim currentPixel As Integer
        ' Sized from the resolution rather than from the byte count, so it holds exactly one value
        ' per sensor pixel.
        Dim resultData() As UShort = New UShort(0 To mPylonCamera.CameraResolution.Width * mPylonCamera.CameraResolution.Height - 1) {}

        currentPixel = 0
        If mPylonCamera.BitDepth > 8 Then
            For i As Integer = 0 To theBytes.Length - 1 Step 2
                currentByte = BitConverter.ToUInt16(theBytes, i)
                resultData(currentPixel) = currentByte
                currentPixel += 1
            Next
            theMatrix = New Intensity16(resultData, mPylonCamera.CameraResolution.Width, mPylonCamera.CameraResolution.Height, True)
        Else
            theMatrix = New Intensity16(New VelmeRel.Algorithms.MatrixByte(theBytes, mPylonCamera.CameraResolution.Width, mPylonCamera.CameraResolution.Height, True))
        End If

        ' Records the camera's real bit depth, since the matrix type itself holds 16-bit values.
        theMatrix.ValidBits = mPylonCamera.BitDepth

        ' The test runs on the rotation part of the value (And 3), not on the enum's name, which
        ' Mono gives as an alias (Rotate180FlipXY for RotateNoneFlipNone). Rotate90 takes the 270
        ' branch and Rotate270 the 90 branch, whatever the flip part. Only the rotation is applied
        ' to the matrix here.
        If (mPylonCamera.RotateFlip And 3) = RotateFlipType.Rotate90FlipNone Then
            theMatrix.rotate(270)
        ElseIf (mPylonCamera.RotateFlip And 3) = RotateFlipType.Rotate270FlipNone Then
            theMatrix.rotate(90)
        ElseIf (mPylonCamera.RotateFlip And 3) = RotateFlipType.Rotate180FlipNone Then
            theMatrix.rotate(180)
        End If

        Return theMatrix

    End Function

    Public ReadOnly Property CameraResolution() As System.Drawing.Size
        Get
            Return mPylonCamera.CameraResolution
        End Get
    End Property


    ''' <summary>
    ''' Reads and writes the camera's exposure directly; values below 10 throw. The exposure
    ''' dialog's live changes and its cancel path both pass through this setter.
    ''' </summary>
    Public Property CameraExposureTime() As Integer
        Get
            Return mPylonCamera.ExposureTime
        End Get
        Set(ByVal Value As Integer)
            If Value < 10 Then
                Throw New Exception("CameraExposureTime cannot be less than 10.")
            End If

            mPylonCamera.ExposureTime = CInt(Value)
        End Set
    End Property

#End Region

#Region "Context Menu"

    Private Sub mContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim theDirectoryInfo As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\Surface Measurement")
    End Sub

#Region "Exposure Time"

    ''' <summary>
    ''' Fires while the dialog is open, so the camera follows the track bar live instead of waiting
    ''' for OK.
    ''' </summary>
    Private Sub mExposureTimeDialog_ExposureTimeChanged(ByVal sender As Object, ByVal value As Integer)
        CameraExposureTime = value
    End Sub

    ''' <summary>
    ''' Saves the current exposure before opening the dialog. OK keeps whatever the live changes
    ''' already set, while any other result writes the saved value back to the camera.
    ''' </summary>
    Private Sub tsmiExposureTime_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ExposureTime As Integer = CameraExposureTime
        mExposureTimeDialog.Exposure = ExposureTime
        If mExposureTimeDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
        Else
            CameraExposureTime = ExposureTime
        End If
    End Sub

    ''' <summary>
    ''' A modal dialog that keeps a NumericUpDown and a TrackBar in step and reports every committed
    ''' value through ExposureTimeChanged. The track bar is the source of truth: the numeric box
    ''' commits into it on Leave or Enter, and its ValueChanged updates the box and raises the
    ''' event.
    ''' </summary>
    Private Class ExposureTimeDialog
        Inherits OkCancelDialog
        ''' <summary>
        ''' Holds the text the numeric box had when it gained focus; it is used to show an edited
        ''' state and to restore an invalid entry.
        ''' </summary>
        Private WorkingExposureTime As Integer
        Private nudExposureTime As NumericUpDown
        Private tbarExposureTime As TrackBar

        Public Event ExposureTimeChanged As ExposureTimeChangedEventHandler
        Public Delegate Sub ExposureTimeChangedEventHandler(ByVal sender As Object, ByVal Value As Integer)

        Public Sub New()
            nudExposureTime = New NumericUpDown()
            nudExposureTime.Width = 65
            nudExposureTime.Location = New Point((Me.ClientSize.Width / 2) - (nudExposureTime.Width / 2), 20)
            AddHandler nudExposureTime.GotFocus, AddressOf nudExposureTime_GotFocus
            AddHandler nudExposureTime.LostFocus, AddressOf nudExposureTime_LostFocus
            AddHandler nudExposureTime.Enter, AddressOf nudExposureTime_Enter
            AddHandler nudExposureTime.TextChanged, AddressOf nudExposureTime_TextChanged
            AddHandler nudExposureTime.Leave, AddressOf nudExposureTime_Leave
            AddHandler nudExposureTime.KeyDown, AddressOf nudExposureTime_KeyDown
            Me.Controls.Add(nudExposureTime)

            tbarExposureTime = New TrackBar()
            tbarExposureTime.Width = 160
            tbarExposureTime.Location = New Point((Me.ClientSize.Width / 2) - (tbarExposureTime.Width / 2), nudExposureTime.Bottom + 12)
            tbarExposureTime.TickStyle = TickStyle.None
            ' These starting limits act as markers that the real limits have not been set yet;
            ' ShowDialog checks for them.
            tbarExposureTime.Minimum = 0
            tbarExposureTime.Maximum = Int32.MaxValue
            AddHandler tbarExposureTime.ValueChanged, AddressOf tbarExposureTime_ValueChanged
            Me.Controls.Add(tbarExposureTime)

            Me.Text = "Camera Exposure Time (usec)"
            Me.ClientSize = New Size(Me.ClientRectangle.Width, tbarExposureTime.Bottom + 44)
        End Sub

        Public Property MinimumExposure() As Integer
            Get
                Return tbarExposureTime.Minimum
            End Get
            Set(ByVal value As Integer)
                ' The check against the current maximum lets the minimum be set first while the
                ' maximum is still Int32.MaxValue.
                If value < 1 Then
                    Throw New Exception("MinimumExposure cannot be less than 1.")
                ElseIf value >= tbarExposureTime.Maximum Then
                    Throw New Exception("MinimumExposure cannot be greater than MaximumExposure.")
                End If

                tbarExposureTime.Minimum = value

                ' The numeric box limits are copied from the track bar so both controls accept the
                ' same range.
                nudExposureTime.Minimum = tbarExposureTime.Minimum

            End Set
        End Property

        Public Property MaximumExposure() As Integer
            Get
                Return tbarExposureTime.Maximum
            End Get
            Set(ByVal value As Integer)
                If value <= tbarExposureTime.Minimum Then
                    Throw New Exception("MaximumExposure cannot be less than MinimumExposure.")
                End If

                tbarExposureTime.Maximum = value

                nudExposureTime.Maximum = tbarExposureTime.Maximum

            End Set
        End Property

        Public Property Exposure() As Integer
            Get
                Return CInt(Me.tbarExposureTime.Value)
            End Get
            Set(ByVal Value As Integer)
                ' Out-of-range values throw rather than being clamped. Setting the track bar here
                ' raises ExposureTimeChanged only once the dialog's handle exists, so presetting
                ' the value before showing the dialog does not change the camera.
                If Value < Me.tbarExposureTime.Minimum Then
                    Throw New Exception("Exposure cannot be less than the allowable Minimum.")
                ElseIf Value > Me.tbarExposureTime.Maximum Then
                    Throw New Exception("Exposure cannot be greater than the allowable Maximum.")
                End If
                tbarExposureTime.Value = Value

                nudExposureTime.Value = Value

            End Set
        End Property


        Public Overloads Function ShowDialog() As DialogResult
            If tbarExposureTime.Minimum = 0 Then
                Throw New Exception("MinimumExposure must be must be assigned before calling ShowDialog.")
            ElseIf tbarExposureTime.Maximum = Int32.MaxValue Then
                Throw New Exception("MaximumExposure must be must be assigned before calling ShowDialog.")
            End If

            Return MyBase.ShowDialog()
        End Function

        ''' <summary>
        ''' While the numeric box has focus the dialog has no accept button, so pressing Enter
        ''' commits the typed value through KeyDown instead of closing the dialog with OK.
        ''' </summary>
        Private Sub nudExposureTime_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
            Me.AcceptButton = Nothing
        End Sub

        Private Sub nudExposureTime_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            Me.AcceptButton = Me.OK_Button
        End Sub

        Private Sub nudExposureTime_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The box text is assigned into an Integer field by implicit conversion, and all of it
            ' is selected so typing replaces it.
            WorkingExposureTime = nudExposureTime.Text
            nudExposureTime.Select(0, nudExposureTime.Text.Length)
        End Sub

        Private Sub nudExposureTime_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Yellow marks a value typed but not yet committed; the color returns to white once
            ' the text matches the saved value or the box loses focus.
            If nudExposureTime.Focused And WorkingExposureTime.ToString <> nudExposureTime.Text Then
                nudExposureTime.BackColor = Color.Yellow
            Else
                nudExposureTime.BackColor = Color.White
            End If


        End Sub

        ''' <summary>
        ''' Non-numeric text is replaced by the value saved on Enter before committing. Writing the
        ''' box's value into the track bar then raises ExposureTimeChanged through the track bar's
        ''' handler.
        ''' </summary>
        Private Sub nudExposureTime_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
            If Not nudExposureTime.Text.IsNumeric Then
                nudExposureTime.Text = WorkingExposureTime.ToString
                nudExposureTime.Value = CType(nudExposureTime.Text, Decimal)
                nudExposureTime.Refresh()
            End If

            nudExposureTime.BackColor = Color.White
            tbarExposureTime.Value = Convert.ToInt32(Me.nudExposureTime.Value)
        End Sub

        Private Sub nudExposureTime_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                ' Enter commits the same way leaving the box does, without moving focus.
                nudExposureTime_Leave(sender, e)
            End If
        End Sub

        Private Sub tbarExposureTime_LostFocus(ByVal sender As Object, ByVal e As EventArgs)

        End Sub

        Private Sub tbarExposureTime_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Values set before the dialog's handle exists are not forwarded, so only changes made
            ' while the dialog is shown reach the camera.
            If Me.IsHandleCreated Then
                nudExposureTime.Value = tbarExposureTime.Value
                RaiseEvent ExposureTimeChanged(Me, tbarExposureTime.Value)
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Removes every handler the constructor attached before the base disposal.
            RemoveHandler nudExposureTime.GotFocus, AddressOf nudExposureTime_GotFocus
            RemoveHandler nudExposureTime.LostFocus, AddressOf nudExposureTime_LostFocus
            RemoveHandler nudExposureTime.Enter, AddressOf nudExposureTime_Enter
            RemoveHandler nudExposureTime.TextChanged, AddressOf nudExposureTime_TextChanged
            RemoveHandler nudExposureTime.Leave, AddressOf nudExposureTime_Leave
            RemoveHandler nudExposureTime.KeyDown, AddressOf nudExposureTime_KeyDown
            RemoveHandler tbarExposureTime.ValueChanged, AddressOf tbarExposureTime_ValueChanged
            MyBase.Dispose(disposing)
        End Sub
    End Class

#End Region

    Private Sub tsmiColorSaturatedDarkPixels_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' One menu item drives both camera flags, so dark and saturated pixel coloring are always
        ' on or off together.
        tsmiColorSaturatedDarkPixels.Checked = Not tsmiColorSaturatedDarkPixels.Checked
        mPylonCamera.ColorDarkPixels = tsmiColorSaturatedDarkPixels.Checked
        mPylonCamera.ColorSaturatedPixels = tsmiColorSaturatedDarkPixels.Checked
    End Sub

    Private Sub tsmiSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim theFileTypes As List(Of FileType) = New List(Of FileType)
        theFileTypes.Add(New FileType("png", "PNG"))

        ' The suggested file name carries a compact timestamp so repeated saves do not collide by
        ' default.
        Dim theFilename As String = "Scanning Camera Grab " & Now.ToString("yyyyMMddTHHmmss")
        Dim filepath As String = Misc.LaunchSaveAsDialog("Save Image", theFileTypes, String.Empty, theFilename)
        If Not String.IsNullOrWhiteSpace(filepath) Then
            ' Saves an averaged, light-compensated grab rather than the frame on screen, using the
            ' global exposure count and stored compensation, and restarts live view afterwards.
            CType(Grab(Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureCount, Globals.Singleton.IsmExternalCameraLightCompensation, True), VelmeRel.Algorithms.Matrix16).make_bitmap.Save(filepath)
        End If

    End Sub

    ''' <summary>
    ''' Averages a grab with no compensation and inverts it; that inverted matrix becomes the global
    ''' compensation that later grabs add back in. It is also written under the common application
    ''' data folder as a timestamped akx_daq file, and live view is restarted here because the grab
    ''' was told not to restart it.
    ''' </summary>
    Private Sub tsmiCaptureLightCompensation_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim theCurrentLightCompensation As Intensity16 = Grab(Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureCount, Nothing, False)
        theCurrentLightCompensation.invert()

        Globals.Singleton().IsmExternalCameraLightCompensation = theCurrentLightCompensation

        Dim theDaqData As akx_daq = New akx_daq
        Dim theList As List(Of Intensity16) = New List(Of Intensity16)
        theList.Add(theCurrentLightCompensation)
        theDaqData.intensity = theList

        Dim filepath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\Surface Measurement\ScanningCameraLightCompensation" & Now.ToString("yyyyMMddTHHmmss") & ".akx_daq"
        theDaqData.save(filepath)

        mPylonCamera.StartLiveView()
    End Sub

    ''' <summary>
    ''' Scans without raising ScanGrabCaptured and resumes live view, then lists each region in name
    ''' order with the decoded text of its last read result. The window title and cursors are
    ''' restored in Finally even if the scan throws.
    ''' </summary>
    Private Sub tsmiScan_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim theResults As Dictionary(Of String, List(Of DatamatrixReadResult))

        Me.Cursor = Cursors.WaitCursor
        mAnnotateViewer.Cursor = Cursors.WaitCursor
        Me.Text = "Scanning Camera (Working...)"

        Try
            theResults = Scan(False, True)

            Dim theSortedResults As SortedDictionary(Of String, List(Of DatamatrixReadResult))
            Dim theMessage As String = Nothing

            ' Copying into a SortedDictionary orders the message lines by region name.
            theSortedResults = New SortedDictionary(Of String, List(Of DatamatrixReadResult))(theResults)

            For Each theKeyValuePair As KeyValuePair(Of String, List(Of DatamatrixReadResult)) In theSortedResults
                theMessage += theKeyValuePair.Key & ": " & theKeyValuePair.Value.Item(theKeyValuePair.Value.Count - 1).DecodedString & vbLf
            Next

            MessageBox.Show(theMessage)
        Finally
            Me.Text = "Scanning Camera"
            Me.Cursor = Cursors.Default
            mAnnotateViewer.Cursor = Cursors.Default
        End Try


    End Sub

#End Region

#Region "Scan"

    Public ReadOnly Property ScanningIndicator() As AlwaysEnabledLabel
        Get
            Return mScanningIndicator
        End Get
    End Property

    ''' <summary>
    ''' Stops live view and takes a single, unaveraged and uncompensated grab. ScanGrabCaptured is
    ''' raised after the image is captured and before live view resumes. The image, the current
    ''' regions and the scan settings then go to the part tracker, which returns the read results
    ''' keyed by region name.
    ''' </summary>
    Private Function Scan2(ByVal RaiseScanGrabCapturedEvent As Boolean, ByVal ResumeLiveView As Boolean) As Dictionary(Of String, List(Of DatamatrixReadResult))
        Dim theImage As Intensity16

        mPylonCamera.StopLiveView()

        theImage = Grab()

        If RaiseScanGrabCapturedEvent Then
            RaiseEvent ScanGrabCaptured(Me)
        End If

        If ResumeLiveView Then
            mPylonCamera.StartLiveView()
        End If

        Return Globals.Singleton.PartTrackingForm.PartTracker.Scan(theImage, Regions, mSettings)
    End Function


    ''' <summary>
    ''' Clears the recipe processor's per-region metadata before scanning, so a scan that throws
    ''' leaves no overrides behind. Each returned region gets an entry; only regions whose last
    ''' result is ReadOK get a serial-number value. With regions R1 read OK and R2 failed, R1 maps
    ''' to its decoded text and R2 to an empty dictionary.
    ''' </summary>
    Private Function Scan(ByVal RaiseScanGrabCapturedEvent As Boolean, ByVal ResumeLiveView As Boolean) As Dictionary(Of String, List(Of DatamatrixReadResult))
        Dim theMetadataOverridePerROI As Dictionary(Of String, Dictionary(Of String, String))
        RecipeProcessor.singleton.MetadataOverridePerROI = Nothing
        theMetadataOverridePerROI = New Dictionary(Of String, Dictionary(Of String, String))


        Dim ScanData As Dictionary(Of String, List(Of DatamatrixReadResult)) = Me.Scan2(RaiseScanGrabCapturedEvent, ResumeLiveView)

        For Each Entry As KeyValuePair(Of String, List(Of DatamatrixReadResult)) In ScanData
            theMetadataOverridePerROI.Add(Entry.Key, New Dictionary(Of String, String))
            If Entry.Value.Item(Entry.Value.Count - 1).Status = DatamatrixReadResult.StatusValue.ReadOK Then
                theMetadataOverridePerROI(Entry.Key).Add(VelmeRel.Algorithms.AcquisitionInfo.PropertyName.SerialNumberId, Entry.Value.Item(Entry.Value.Count - 1).DecodedString)
            End If
        Next


        ' When the scan returns no regions the dictionary is empty and the override stays Nothing
        ' rather than an empty dictionary.
        If theMetadataOverridePerROI.Count > 0 Then
            RecipeProcessor.singleton.MetadataOverridePerROI = theMetadataOverridePerROI
        End If

        Return ScanData
    End Function

    ''' <summary>
    ''' The public entry always raises ScanGrabCaptured, unlike the menu-driven scan.
    ''' </summary>
    Public Function Scan(ByVal ResumeLiveView As Boolean) As Dictionary(Of String, List(Of DatamatrixReadResult))
        Return Me.Scan(True, ResumeLiveView)
    End Function

    Public Event ScanGrabCaptured(ByVal sender As Object)

#End Region

#Region "Form"

    ''' <summary>
    ''' Cancelling the close and hiding keeps the form, camera and regions alive so the form can be
    ''' shown again.
    ''' </summary>
    Private Sub frmScanningCamera_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub


    ''' <summary>
    ''' Live view and the scanning light are tied to activation, so both stop whenever another
    ''' window takes focus.
    ''' </summary>
    Private Sub frmScanningCamera_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        mPylonCamera.StartLiveView()
        Globals.Singleton.Ttsm_Plc.ScanningLight = True
    End Sub

    Private Sub frmScanningCamera_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        Globals.Singleton.Ttsm_Plc.ScanningLight = False
        mPylonCamera.StopLiveView()
    End Sub

#End Region

#Region "Live View"

    ''' <summary>
    ''' Frames are dropped while the form is hidden. Invoke runs the viewer update on the thread
    ''' that owns the form and waits for it to finish before returning.
    ''' </summary>
    Private Sub mPylonCamera_NewLiveGrab(ByVal sender As Object, ByVal Image As System.Drawing.Bitmap)
        If Me.Visible Then
            Me.Invoke(New mPylonCamera_NewLiveGrab_HandlerMethodInfo(AddressOf mPylonCamera_NewLiveGrab_Handler), New Object() {sender, Image})
        End If
    End Sub

    Public Delegate Sub mPylonCamera_NewLiveGrab_HandlerMethodInfo(ByVal sender As Object, ByVal Image As Bitmap)

    ''' <summary>
    ''' Replaces the viewer image with each live frame; the annotation layer stays in place, so
    ''' regions remain drawn over the new image.
    ''' </summary>
    Private Sub mPylonCamera_NewLiveGrab_Handler(ByVal sender As Object, ByVal Image As Bitmap)
        mAnnotateViewer.Image = AtalaImage.FromBitmap(Image)
    End Sub

#End Region

End Class
