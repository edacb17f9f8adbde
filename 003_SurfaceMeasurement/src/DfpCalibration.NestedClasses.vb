' Defines helper types nested in DfpCalibration. XyCalibrationTarget holds the circle-grid target
' geometry and field-of-view bounds; its setters check each value as it is assigned, and Validate
' checks that all values are present and consistent with each other. DistanceMessageAndDirection
' bundles a move distance, a message and a direction. DFPMeasurementEventTarget connects the
' engine's asynchronous ANALYSIS_END and FAILURE events to one blocking caller through a two-party
' Barrier. WizardPanel supplies a fixed-size Panel that Setup1 inherits, and Setup1 declares its
' controls and state fields.
Option Explicit On 
Option Strict On

Imports VelmeRel.Algorithms
Imports VelmeRel.DFP
Imports VelmeRel.Utility

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq

Imports System.Threading
Imports VelmeRel.Utility.units
Imports VelmeRel.Modbus

''' <summary>Contains all of the methods involved in DFP calibration</summary>
Partial Public Class DfpCalibration
    Implements IDisposable

#Region "Classes"

    ''' <summary>Specifies the location and size of the checkerboard square, and the min/max field of view for calibrating XY
    ''' </summary>
    Partial Public Class XyCalibrationTarget


        ''' <summary>
        ''' Assigns through the properties rather than the backing fields, so the same unit and size
        ''' checks apply; MinFov is not checked against MaxFov until Validate.
        ''' </summary>
        Sub New(ByVal CircleSpacing As Single_w_length,
                ByVal CircleGridLayout As Size,
                ByVal MinFov As SizeF_w_length,
                ByVal MaxFov As SizeF_w_length)
            Me.CircleSpacing = CircleSpacing
            Me.CircleGridLayout = CircleGridLayout
            Me.MinFov = MinFov
            Me.MaxFov = MaxFov
        End Sub

        ''' <summary>
        ''' Passes rhs's backing fields through the setters, which build new length objects, so the
        ''' copy does not hold rhs's instances; Nothing fields stay Nothing.
        ''' </summary>
        Sub New(ByVal rhs As XyCalibrationTarget)
            Me.New(rhs.mCircleSpacing, rhs.mCircleGridLayout, rhs.mMinFov, rhs.mMaxFov)
        End Sub

        Public Property CircleSpacing As Single_w_length
            Get
                ' Returns a fresh Single_w_length, so callers never receive the stored instance.
                Return If(mCircleSpacing Is Nothing, Nothing, New Single_w_length(mCircleSpacing))
            End Get
            Set(value As Single_w_length)
                If value Is Nothing Then
                    mCircleSpacing = Nothing
                Else
                    ' A value is accepted only with a real unit and at least 0.1 mm after
                    ' conversion. For example, 0.005 cm converts to 0.05 mm and is rejected, while
                    ' 0.04 cm converts to 0.4 mm and passes.
                    If value.unit.is_none Then Throw New Exception("CircleSpacing unit cannot be 'NONE.")
                    If value.val_as(length.millimeter) < 0.1 Then Throw New Exception("SquareSize must be at least 0.1 mm")
                    mCircleSpacing = New Single_w_length(value)
                End If
            End Set
        End Property

        Public Property CircleGridLayout As Size
            Get
                Return mCircleGridLayout
            End Get
            Set(value As Size)
                ' An empty Size (0x0) is allowed and serves as the unassigned marker that Validate
                ' later rejects; any other size needs both sides to be at least 1, so 7x0 throws.
                If Not value.IsEmpty And (value.Width < 1 Or value.Height < 1) Then
                    Throw New Exception("Invalid CircleGridLayout: (" & value.Width & "x" & value.Height & ")")
                End If
                mCircleGridLayout = value
            End Set
        End Property

        Public Property MinFov() As SizeF_w_length
            Get
                Return If(mMinFov Is Nothing, Nothing, New SizeF_w_length(mMinFov))
            End Get
            Set(value As SizeF_w_length)
                If value Is Nothing Then
                    mMinFov = Nothing
                Else
                    If value.unit.is_none Then Throw New Exception("MinFov unit cannot be 'NONE.")
                    ' Checks the size converted to mm, but stores the value in its original unit.
                    ' Either side under 0.1 mm rejects it, so 50 x 0.05 mm throws.
                    With value.val_as(length.millimeter)
                        If .Width < 0.1 Or .Height < 0.1 Then Throw New Exception("MinFov cannot be smaller than 0.1 x 0.1 mm")
                        mMinFov = New SizeF_w_length(value)
                    End With
                End If
            End Set
        End Property

        Public Property MaxFov() As SizeF_w_length
            Get
                Return If(mMaxFov Is Nothing, Nothing, New SizeF_w_length(mMaxFov))
            End Get
            Set(value As SizeF_w_length)
                If value Is Nothing Then
                    mMaxFov = Nothing
                Else
                    If value.unit.is_none Then Throw New Exception("MaxFov unit cannot be 'NONE.")
                    With value.val_as(length.millimeter)
                        ' Uses the same 0.1 mm floor per side as MinFov; the order relative to
                        ' MinFov is checked only in Validate.
                        If .Width < 0.1 Or .Height < 0.1 Then Throw New Exception("MaxFov cannot be smaller than 0.1 x 0.1 mm")
                        mMaxFov = New SizeF_w_length(value)
                    End With
                End If
            End Set
        End Property

        ''' <summary>
        ''' Turns any exception from Validate into False, so callers can test completeness without
        ''' handling exceptions.
        ''' </summary>
        Public Function FullyDefined() As Boolean
            Try
                Validate()
            Catch e As Exception
                Return False
            End Try
            Return True
        End Function

        Public Sub Validate()
            ' Checks run in order, so only the first missing value is reported.
            If mCircleSpacing Is Nothing Then Throw New Exception("CircleSpacing has not been assigned.")
            If mCircleGridLayout.IsEmpty Then Throw New Exception("CircleGridLayout has not been assigned.")
            If mMinFov Is Nothing Then Throw New Exception("MinFov has not been assigned.")
            If mMaxFov Is Nothing Then Throw New Exception("MaxFov has not been assigned.")
            ' Compares in mm, so the two bounds may use different units. MinFov 10x10 mm against
            ' MaxFov 0.8x0.8 cm fails because 10 > 8. Each side is tested separately, and equal
            ' sizes pass.
            If mMinFov.val_as(length.millimeter).Width > mMaxFov.val_as(length.millimeter).Width Or
                    mMinFov.val_as(length.millimeter).Height > mMaxFov.val_as(length.millimeter).Height Then
                Throw New Exception("MinFov (" & mMinFov.val_as(length.millimeter).Width & " x " & mMinFov.val_as(length.millimeter).Height & " mm) cannot be larger than " &
                                "MaxFov (" & mMaxFov.val_as(length.millimeter).Width & " x " & mMaxFov.val_as(length.millimeter).Height & " mm)")
            End If
        End Sub
    End Class
    ''' <summary>Class used to simplify moving to calibration distances.</summary>
    Private Class DistanceMessageAndDirection
        ''' <summary>Distance to move to object.</summary>
        Dim mDistance As Single_w_length
        ''' <summary>Message to display while moving to <see cref="mDistance"/>.</summary>
        Dim mMessage As String
        ''' <summary>True if we want to move nearer to the object.</summary>
        Dim mMoveNearer As Boolean
        ''' <summary>
        ''' Rejects a null distance or an empty message, and stores its own copy of the distance.
        ''' </summary>
        Sub New(ByVal Distance As Single_w_length, ByVal Message As String, ByVal MoveNearer As Boolean)
            If Distance Is Nothing Then Throw New Exception("Distance cannot be null.")
            If String.IsNullOrEmpty(Message) Then Throw New Exception("Message cannot be empty.")
            mDistance = New Single_w_length(Distance)
            mMessage = Message
            mMoveNearer = MoveNearer
        End Sub
        ''' <summary>
        ''' Unlike XyCalibrationTarget's getters, this returns the stored instance itself, not a
        ''' copy.
        ''' </summary>
        ReadOnly Property Distance As Single_w_length
            Get
                Return mDistance
            End Get
        End Property
        ReadOnly Property Message As String
            Get
                Return mMessage
            End Get
        End Property
        ReadOnly Property MoveNearer As Boolean
            Get
                Return mMoveNearer
            End Get
        End Property
    End Class

    ''' <summary>Handles events.</summary>
    Private Class DFPMeasurementEventTarget
        ''' <summary>Return value from most recent ANALYSIS_END event.</summary>
        Dim mEventResult As VelmeRel.Engine.EventResult
        ''' <summary>Return value after waiting for async event.</summary>
        Dim success As Boolean

        ''' <summary>
        ''' Two participants: the thread in WaitForResult and the thread raising the engine event.
        ''' Each calls SignalAndWait, so neither continues until the other has arrived.
        ''' </summary>
        Dim mBarrier As New System.Threading.Barrier(2)

        Dim mControl As New System.Windows.Forms.Control

        Sub New()
        End Sub

        ''' <summary><see cref="EventResult"/> object obtained at end of measurement.</summary>
        ReadOnly Property Result As VelmeRel.Engine.EventResult
            Get
                Return mEventResult
            End Get
        End Property

        Public Sub UnhookEvents()
            ' Removing before adding keeps one subscription per event. A duplicate AddHandler
            ' would run a handler twice per event, making an extra barrier arrival.
            RemoveHandler VelmeRel.Engine.EventMgr.singleton().ANALYSIS_END, AddressOf Engine_ANALYSIS_END
            RemoveHandler VelmeRel.Engine.EventMgr.singleton().FAILURE, AddressOf Engine_FAILURE
        End Sub
        ''' <summary>Connects to <see cref="VelmeRel.Engine.EventMgr"/> events.</summary>
        ''' <remarks>Make sure to call <see cref="UnhookEvents"/> before hooking.</remarks>
        Public Sub HookEvents()
            ' Must be called before WaitForResult; otherwise no handler ever signals the barrier.
            AddHandler VelmeRel.Engine.EventMgr.singleton().ANALYSIS_END, AddressOf Engine_ANALYSIS_END
            AddHandler VelmeRel.Engine.EventMgr.singleton().FAILURE, AddressOf Engine_FAILURE
        End Sub

        Private Sub Engine_ANALYSIS_END(e As VelmeRel.Engine.EventResult)
            ' The result and flag are written before the handler arrives at the barrier, so the
            ' waiter reads them only after this handler has set them.
            mEventResult = e
            success = True
            LogFile.info("SurfaceMeasurement", "DFPMeasurementEventTarget got measurement")
            ' Blocks the event-raising thread until the waiter arrives, which keeps one event
            ' paired with one WaitForResult call.
            mBarrier.SignalAndWait()
        End Sub

        Private Sub Engine_FAILURE(e As VelmeRel.Engine.EventFailure)
            LogFile.info("SurfaceMeasurement", "DFPMeasurementEventTarget got FAILURE: " & e.Msg)
            ' mEventResult is left unchanged here, so Result still holds whatever the last
            ' successful event stored.
            success = False
            ' The dialog is modal and shown before signalling, so WaitForResult stays blocked
            ' until the user closes it.
            System.Windows.Forms.MessageBox.Show("FAILURE_handler")
            mBarrier.SignalAndWait()
        End Sub

        ''' <summary>Blocks until a result is ready.</summary>
        ''' <remarks>Make sure to call <see cref="HookEvents"/> or this will block forever.</remarks>
        ''' <returns><c>true</c> if an ANALYSIS_END event was received successfully.</returns>
        Function WaitForResult() As Boolean
            ' Returns the flag set by whichever handler completed this barrier phase; if neither
            ' event fires, this call never returns.
            mBarrier.SignalAndWait()
            Return success
        End Function
    End Class

    ''' <summary>The screen that works with the setup yaml file.</summary>
    Public Class WizardPanel
        Implements IDisposable
        Protected mPanel As System.Windows.Forms.Panel
        Public Sub New()
            ' Subclasses place their controls on this fixed 445x225 panel, which is exposed
            ' through Control.
            mPanel = New Panel
            mPanel.Size = New System.Drawing.Size(445, 225)
        End Sub

        Public ReadOnly Property Control As Panel
            Get
                Return mPanel
            End Get
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only the flag is changed here; the shown code releases nothing from mPanel.
            If Not Me.disposedValue Then
            End If
            ' Set on every call, so later calls repeat no work.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region
    End Class

    Partial Public Class Setup1
        Inherits WizardPanel

        ''' <summary>
        ''' Setup1's controls are held as fields on the inherited WizardPanel.
        ''' </summary>
        Private lblMethod As Label
        Private rbtFractional As RadioButton
        Private rbtPolynomial As RadioButton
        Private chkPerformXyCalibration As CheckBox
        Private chkLightCompensation As CheckBox
        'Field of view
        Private lblFieldOfView As Label
        Private lblFovWidth As Label
        Private nudFovWidth As NumericUpDown
        Private lblFovHeight As Label
        ''' <summary>
        ''' Field-of-view height uses a TextBox, while width uses a NumericUpDown.
        ''' </summary>
        Private txtFovHeight As TextBox
        Private lblCircleGrid As Label
        Private cmbCircleGrid As ComboBox
        Private lblCircleSpacing As Label
        Private nudCircleSpacing As NumericUpDown
        Private lblColumnCount As Label
        Private nudColumnCount As NumericUpDown
        Private lblRowCount As Label
        Private nudRowCount As NumericUpDown
        Private lblMaxDepthOfField As Label
        Private txtMaxDepthOfField As TextBox


        Private lblCameraLensFStop As Label

        ''' <summary>
        ''' The field-of-view bounds are kept with their units, as in XyCalibrationTarget.
        ''' </summary>
        Private MinimumFieldOfView As SizeF_w_length
        Private MaximumFieldOfView As SizeF_w_length
        Private WorkingNumericUpDownValue As Decimal

        ''' <summary>The resolution as reported by the camera, used to compute the maximum field of view.</summary>
        Private CameraResolution As Size

        ''' <summary>The maximum supported depth of field in mm of the device.</summary>
        Private mMaximumSupportedDof As Single_w_length

        ''' <summary>
        ''' Each entry can be checked with FullyDefined or Validate before use.
        ''' </summary>
        Private mXyCalibrationTargets As List(Of XyCalibrationTarget)

        Private lblCalibrationRangeLabel As Label
        Private btnSetToMax As Button
        Private mToolTip As ToolTip

        ''' <summary>
        ''' Declared with Setup1's own NumericUpDown2 type, not the standard NumericUpDown used by
        ''' the other spin boxes.
        ''' </summary>
        Private nudCalibrationRange As Setup1.NumericUpDown2

        'NumberOfMeasurements
        Private lblNumberOfMeasurements As Label

        Private nudNumberOfMeasurements As NumericUpDown

        'order
        Private lblOrder As Label

        Private nudOrder As NumericUpDown

        Private mProjectorPatternColor As DLPProjector.PatternColorEnum

        ''' <summary>Either R, G, or B, depending on what wavelength to use to compute the depth of field.</summary>
        Private mRGBWavelength As RgbWavelength


#Disable Warning IDE1006 ' Naming Styles
        ''' <summary>
        ''' Held as a String, unlike the length values, which carry units through Single_w_length.
        ''' </summary>
        Private mCameraLensFStop As String
#Enable Warning IDE1006 ' Naming Styles

    End Class
#End Region
End Class
