Option Explicit On
Option Strict On
Imports VelmeRel
Imports Atalasoft.Annotate.UI

''' <summary>
''' Process-wide holder for devices, lens controls, viewers, images and inspection state shared
''' between windows. All of it lives on the one instance returned by Singleton().
''' </summary>
Public Class Globals
    ''' <summary>
    ''' Holds the one shared instance; it is assigned only inside Singleton(), and only after a
    ''' constructor call completes without throwing.
    ''' </summary>
    Private Shared Instance As Globals
    ''' <summary>
    ''' Built and configured once in the constructor, then exposed only through the read-only
    ''' DisplacementSmoothingFilter, so every caller works on the same filter object and sees any
    ''' setting another caller changes on it.
    ''' </summary>
    Private mDisplacementSmoothingFilter As Algorithms.Filters.MovingAverage
    ''' <summary>
    ''' Like the other Boolean flags here, this starts False, and its setter stores the value
    ''' without checking it or acting on it.
    ''' </summary>
    Private mPreProfileTrack As Boolean
    Private mModuleLoaderControls As ModuleLoaderControls
    Private mApplicationIdle As Utility.ApplicationIdle
    Private mTtsmMachineControls As TtsmMachineControls
    ''' <summary>
    ''' Lens controls are created elsewhere and handed in through the setters; this class never
    ''' constructs, opens or closes them.
    ''' </summary>
    Private mCameraLensControl As LensController.LensControl
    ''' <summary>
    ''' Stored separately from the lens controls; assigning a new configuration does not reconfigure
    ''' any LensControl already held here.
    ''' </summary>
    Private mLensControllerConfiguration As LensController.LensControllerConfiguration
    Private mDfpCameraLensControl As LensController.LensControl
    Private mDfpProjectorLensControl As LensController.LensControl
    ''' <summary>
    ''' A form reference, like mfrmCameraControl and mPartTrackingForm; it stays Nothing until a
    ''' caller assigns an existing window.
    ''' </summary>
    Private mDfpProjectorPositionControl As frmProjectorPositionControl
    Private mDualPhaseAveraging As Boolean
    Private mDicLeftCameraLensControl As LensController.LensControl
    Private mDicRightCameraLensControl As LensController.LensControl
    Private mDicFrontCameraLensControl As LensController.LensControl
    Private mDicBackCameraLensControl As LensController.LensControl
    Private mfrmCameraControl As frmCameraControl
    Private mPartTrackingForm As PartTracking.frmPartTracker
    Private mMotionControl As MotionControl
    ''' <summary>
    ''' These viewer objects are created with the instance and exposed read-only, so every caller
    ''' shares the same ones for as long as the instance lives.
    ''' </summary>
    Private mDisplayROI As New dotAnnotateExtensions.AkroRectangleAnnotation()
    Private mROIViewer As New Velmerel.StudioControls.ROIViewer()
    ''' <summary>
    ''' The four AnnotateViewer fields are independent objects; nothing in this class links a viewer
    ''' to the image field with the same number.
    ''' </summary>
    Private mAnnotateViewer1 As Atalasoft.Annotate.UI.AnnotateViewer = New Atalasoft.Annotate.UI.AnnotateViewer()
    Private mAnnotateViewer2 As Atalasoft.Annotate.UI.AnnotateViewer = New Atalasoft.Annotate.UI.AnnotateViewer()
    Private mAnnotateViewer3 As Atalasoft.Annotate.UI.AnnotateViewer = New Atalasoft.Annotate.UI.AnnotateViewer()
    Private mAnnotateViewer4 As Atalasoft.Annotate.UI.AnnotateViewer = New Atalasoft.Annotate.UI.AnnotateViewer()
    ''' <summary>
    ''' Nothing until assigned. The setters below replace the reference and do nothing with the
    ''' image previously held.
    ''' </summary>
    Private mAtalasoftImage1 As Atalasoft.Imaging.AtalaImage
    Private mAtalasoftImage2 As Atalasoft.Imaging.AtalaImage
    Private mAtalasoftImage3 As Atalasoft.Imaging.AtalaImage
    Private mAtalasoftImage4 As Atalasoft.Imaging.AtalaImage
    ''' <summary>
    ''' Defaults to 0 until a caller sets it; this class never reads the value from either PLC
    ''' object.
    ''' </summary>
    Private mPlcFirmwareVersion As Integer
    ''' <summary>
    ''' Built in the constructor on a fixed port and exposed read-only, so the port cannot be
    ''' changed through this class.
    ''' </summary>
    Private mSingleAxisMisumi As MotionSystems.SingleAxisMisumi
    Private mIsmPlc As IsmPlc
    Private mSimulateISM As Boolean
    ''' <summary>
    ''' Starts as a default settings object, but the setter accepts Nothing.
    ''' </summary>
    Private mCurrentIsmSettings As New frmIsmSettings.IsmSettings()
    ''' <summary>
    ''' Nothing until the setter first runs; from then on it holds a copy built by the setter, never
    ''' the caller's own object.
    ''' </summary>
    Private mIsmExternalCameraLightCompensation As Algorithms.Intensity16
    ''' <summary>
    ''' Created empty with the instance, and the same list object is handed to every caller for the
    ''' life of the instance.
    ''' </summary>
    Private mIsmRecipeResults As New List(Of Recipe.AnalysisRecipe)
    Private mIsmRemoteControlled As Boolean
    Private mInspectionTimestamp As String
    ''' <summary>
    ''' Guid is a value type, so this reads as Guid.Empty until a caller assigns an id.
    ''' </summary>
    Private mInspectionId As Guid
    ''' <summary>
    ''' The calibration and the two f-stop fields below are set independently; assigning one does
    ''' not update or check the others, and the f-stops read 0 until set.
    ''' </summary>
    Private mDfpZcalibration As Algorithms.VolumetricCalibration
    Private mDfpZCalibrationCameraLensFStop As Single
    Private mDfpZCalibrationProjectorLensFStop As Single
    ''' <summary>
    ''' Unlike mIsmExternalCameraLightCompensation, this is stored by reference, so later changes
    ''' the caller makes to the object show through here.
    ''' </summary>
    Private mRestrictedPixelMap As Algorithms.Intensity16
    Private mTtsmPlc As TtsmPlc
    ''' <summary>
    ''' Constructed in the constructor and exposed read-only; that code builds the window but does
    ''' not show it.
    ''' </summary>
    Private mScanningCamera As frmScanningCamera
    Private mLastScanResults As Dictionary(Of String, List(Of PartTracking.PartTracker.DatamatrixReadResult))
    ''' <summary>
    ''' Holds the default value of its type until a caller assigns one.
    ''' </summary>
    Private mThermalSource As Engine.AnalysisEngine.ThermalSource_t

    ''' <summary>
    ''' This and the other read-only device properties return objects built in the constructor; none
    ''' can be replaced afterwards.
    ''' </summary>
    Public ReadOnly Property ModuleLoaderControls As ModuleLoaderControls
        Get
            ' The getter returns the shared object itself, so callers that change its state affect
            ' every other user of the instance.
            Return mModuleLoaderControls
        End Get
    End Property

    Public ReadOnly Property ApplicationIdle As Utility.ApplicationIdle
        Get
            Return mApplicationIdle
        End Get
    End Property

    Public ReadOnly Property TtsmMachineControls As TtsmMachineControls
        Get
            Return mTtsmMachineControls
        End Get
    End Property

    Public Property CameraLensControl As LensController.LensControl
        Get
            Return mCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            ' Plain replacement: the previously held lens control is neither closed nor released
            ' here.
            mCameraLensControl = value
        End Set
    End Property

    Public Property LensControllerConfiguration As LensController.LensControllerConfiguration
        Get
            Return mLensControllerConfiguration
        End Get
        Set(ByVal value As LensController.LensControllerConfiguration)
            mLensControllerConfiguration = value
        End Set
    End Property

    Public Property DfpCameraLensControl As LensController.LensControl
        Get
            Return mDfpCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            ' The DFP and DIC lens setters reject Nothing, so once assigned these cannot be
            ' cleared; until then their getters return Nothing. CameraLensControl has no such
            ' check.
            If value Is Nothing Then Throw New Exception("DfpCameraLensControl cannot be null.")
            ' The Nothing check comes before the assignment, so a rejected call leaves the earlier
            ' control in place instead of clearing it.
            mDfpCameraLensControl = value
        End Set
    End Property

    Public Property DfpProjectorLensControl As LensController.LensControl
        Get
            Return mDfpProjectorLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            ' Same pattern as DfpCameraLensControl: a rejected Nothing throws before the field
            ' changes.
            If value Is Nothing Then Throw New Exception("DfpProjectorLensControl cannot be null.")
            mDfpProjectorLensControl = value
        End Set
    End Property

    Public Property DfpProjectorPositionControl As frmProjectorPositionControl
        Get
            Return mDfpProjectorPositionControl
        End Get
        Set(ByVal value As frmProjectorPositionControl)
            ' Rejecting Nothing here also means a closed or disposed window can only be swapped
            ' for another instance, not cleared.
            If value Is Nothing Then Throw New Exception("DfpProjectorPositionControl cannot be null.")
            mDfpProjectorPositionControl = value
        End Set
    End Property

    Public Property DualPhaseAveraging As Boolean
        Get
            Return mDualPhaseAveraging
        End Get
        Set(ByVal value As Boolean)
            ' Only stored; this class does not apply the setting to any filter or device.
            mDualPhaseAveraging = value
        End Set
    End Property

    Public Property DicLeftCameraLensControl As LensController.LensControl
        Get
            Return mDicLeftCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            If value Is Nothing Then Throw New Exception("DicLeftCameraLensControl cannot be null.")
            mDicLeftCameraLensControl = value
        End Set
    End Property

    Public Property DicRightCameraLensControl As LensController.LensControl
        Get
            Return mDicRightCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            If value Is Nothing Then Throw New Exception("DicRightCameraLensControl cannot be null.")
            mDicRightCameraLensControl = value
        End Set
    End Property

    Public Property DicFrontCameraLensControl As LensController.LensControl
        Get
            Return mDicFrontCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            If value Is Nothing Then Throw New Exception("DicFrontCameraLensControl cannot be null.")
            mDicFrontCameraLensControl = value
        End Set
    End Property

    Public Property DicBackCameraLensControl As LensController.LensControl
        Get
            Return mDicBackCameraLensControl
        End Get
        Set(ByVal value As LensController.LensControl)
            If value Is Nothing Then Throw New Exception("DicBackCameraLensControl cannot be null.")
            mDicBackCameraLensControl = value
        End Set
    End Property

    Public Property CameraControlWindow As frmCameraControl
        Get
            ' The property name differs from its backing field mfrmCameraControl; both refer to
            ' the same frmCameraControl reference.
            Return mfrmCameraControl
        End Get
        Set(ByVal value As frmCameraControl)
            mfrmCameraControl = value
        End Set
    End Property

    Public Property PartTrackingForm As PartTracking.frmPartTracker
        Get
            Return mPartTrackingForm
        End Get
        Set(ByVal value As PartTracking.frmPartTracker)
            mPartTrackingForm = value
        End Set
    End Property

    Public Property MotionControl() As MotionControl
        Get
            Return mMotionControl
        End Get
        Set(ByVal value As MotionControl)
            mMotionControl = value
        End Set
    End Property

    Public ReadOnly Property DisplayROI() As dotAnnotateExtensions.AkroRectangleAnnotation
        Get
            ' The annotation is created with the instance, and this class never attaches it to any
            ' viewer, so attaching it is left to the callers.
            Return mDisplayROI
        End Get
    End Property

    Public ReadOnly Property ROIViewer() As Velmerel.StudioControls.ROIViewer
        Get
            Return mROIViewer
        End Get
    End Property

    Public ReadOnly Property AnnotateViewer1 As AnnotateViewer
        Get
            Return mAnnotateViewer1
        End Get
    End Property

    Public ReadOnly Property AnnotateViewer2 As AnnotateViewer
        Get
            Return mAnnotateViewer2
        End Get
    End Property

    Public ReadOnly Property AnnotateViewer3 As AnnotateViewer
        Get
            Return mAnnotateViewer3
        End Get
    End Property

    Public ReadOnly Property AnnotateViewer4 As AnnotateViewer
        Get
            Return mAnnotateViewer4
        End Get
    End Property

    Public Property AtalasoftImage1 As Atalasoft.Imaging.AtalaImage
        Get
            Return mAtalasoftImage1
        End Get
        Set(ByVal value As Atalasoft.Imaging.AtalaImage)
            mAtalasoftImage1 = value
        End Set
    End Property

    Public Property AtalasoftImage2 As Atalasoft.Imaging.AtalaImage
        Get
            Return mAtalasoftImage2
        End Get
        Set(ByVal value As Atalasoft.Imaging.AtalaImage)
            mAtalasoftImage2 = value
        End Set
    End Property

    Public Property AtalasoftImage3 As Atalasoft.Imaging.AtalaImage
        Get
            Return mAtalasoftImage3
        End Get
        Set(ByVal value As Atalasoft.Imaging.AtalaImage)
            mAtalasoftImage3 = value
        End Set
    End Property

    Public Property AtalasoftImage4 As Atalasoft.Imaging.AtalaImage
        Get
            Return mAtalasoftImage4
        End Get
        Set(ByVal value As Atalasoft.Imaging.AtalaImage)
            mAtalasoftImage4 = value
        End Set
    End Property

    Public ReadOnly Property DisplacementSmoothingFilter As Algorithms.Filters.MovingAverage
        Get
            ' The returned filter already has its edge mode set by the constructor.
            Return mDisplacementSmoothingFilter
        End Get
    End Property

    'Was Privated to force a singleton call
    Protected Sub New()
        ' Constructing the instance builds the PLC objects, the single-axis motion system on the
        ' fixed port COM2, the scanning camera window and the machine and module loader controls.
        ' The first Singleton() call therefore does all of this work.
        mDisplacementSmoothingFilter = New Algorithms.Filters.MovingAverage(5, 3, 2)
        ' The edge mode is set straight after the filter is built, before Singleton() hands the
        ' instance out, so no caller ever sees the filter with any other initial mode.
        mDisplacementSmoothingFilter.edgemode = Algorithms.Filters.EdgeMode_t.WithDataAverage
        ' Both PLC objects are built together here and exposed only through the read-only Ism_Plc
        ' and Ttsm_Plc.
        mIsmPlc = New IsmPlc()
        mTtsmPlc = New TtsmPlc()
        ' If this or any later line throws, the objects already built are dropped, and the next
        ' Singleton() call constructs all of them again from the start.
        mSingleAxisMisumi = New MotionSystems.SingleAxisMisumi("COM2")
        ' The machine controls and the module loader controls are both given the same license
        ' value.
        mTtsmMachineControls = New TtsmMachineControls(License.LicenseCheck.VelmeRel_Internal_License)
        mApplicationIdle = New Utility.ApplicationIdle
        mScanningCamera = New frmScanningCamera()
        ' Built last, so it is never created when any earlier constructor in this sequence throws.
        mModuleLoaderControls = New ModuleLoaderControls(License.LicenseCheck.VelmeRel_Internal_License)
    End Sub

    'Static function to control singleton object
    Public Shared Function Singleton() As Globals
        ' Created lazily on first call. If the constructor throws, Instance stays Nothing and the
        ' next call tries again.
        If Instance Is Nothing Then Instance = New Globals
        ' Every call after the first successful one returns this same object without building
        ' anything.
        Return Instance
    End Function

    Public Property PlcFirmwareVersion As Integer
        Get
            Return mPlcFirmwareVersion
        End Get
        Set(value As Integer)
            ' Stored as given; nothing here reads this value back from either PLC.
            mPlcFirmwareVersion = value
        End Set
    End Property

    Public ReadOnly Property SingleAxisMisumi As MotionSystems.SingleAxisMisumi
        Get
            Return mSingleAxisMisumi
        End Get
    End Property

    Public ReadOnly Property Ism_Plc As IsmPlc
        Get
            ' The property name Ism_Plc differs from its backing field; it returns the PLC object
            ' built in the constructor.
            Return mIsmPlc
        End Get
    End Property

    Public Property SimulateISM As Boolean
        Get
            Return mSimulateISM
        End Get
        Set(value As Boolean)
            ' Only a flag: the constructor builds the real PLC and motion objects whether or not
            ' simulation is set.
            mSimulateISM = value
        End Set
    End Property

    Public Property CurrentIsmSettings As frmIsmSettings.IsmSettings
        Get
            ' The getter returns the stored settings object itself, so a caller that edits its
            ' members changes the settings every other caller sees.
            Return mCurrentIsmSettings
        End Get
        Set(value As frmIsmSettings.IsmSettings)
            mCurrentIsmSettings = value
        End Set
    End Property

    Public Property IsmExternalCameraLightCompensation As Algorithms.Intensity16
        Get
            ' The getter returns the stored copy directly, so changes made to that returned object
            ' do alter the shared value.
            Return mIsmExternalCameraLightCompensation
        End Get
        Set(value As Algorithms.Intensity16)
            ' Stores a new Intensity16 built from the value rather than the value itself, so the
            ' getter returns a different object from the one passed in.
            mIsmExternalCameraLightCompensation = New Algorithms.Intensity16(value)
        End Set
    End Property

    ''' <summary>
    ''' Only the reference is read-only; callers can still add to and clear the shared list itself.
    ''' </summary>
    Public ReadOnly Property IsmRecipeResults As List(Of Recipe.AnalysisRecipe)
        Get
            Return mIsmRecipeResults
        End Get
    End Property

    Public Property IsmRemoteControlled As Boolean
        Get
            Return mIsmRemoteControlled
        End Get
        Set(value As Boolean)
            ' Stored as given; nothing in this class reads it or reacts to it.
            mIsmRemoteControlled = value
        End Set
    End Property

    Public Property PreProfileTrack As Boolean
        Get
            Return mPreProfileTrack
        End Get
        Set(ByVal value As Boolean)
            mPreProfileTrack = value
        End Set
    End Property

    Public Property InspectionTimestamp As String
        Get
            Return mInspectionTimestamp
        End Get
        Set(value As String)
            ' Kept as free text; this class does not check or parse the timestamp format.
            mInspectionTimestamp = value
        End Set
    End Property

    Public Property InspectionId As Guid
        Get
            Return mInspectionId
        End Get
        Set(value As Guid)
            ' The id and the timestamp are separate properties, and setting one leaves the other
            ' unchanged.
            mInspectionId = value
        End Set
    End Property

    Public Property DfpZcalibration As Algorithms.VolumetricCalibration
        Get
            Return mDfpZcalibration
        End Get
        Set(value As Algorithms.VolumetricCalibration)
            ' Stored by reference with no check, so Nothing is accepted and clears the
            ' calibration.
            mDfpZcalibration = value
        End Set
    End Property

    Public Property DfpZCalibrationCameraLensFStop As Single
        Get
            Return mDfpZCalibrationCameraLensFStop
        End Get
        Set(value As Single)
            mDfpZCalibrationCameraLensFStop = value
        End Set
    End Property

    Public Property DfpZCalibrationProjectorLensFStop As Single
        Get
            Return mDfpZCalibrationProjectorLensFStop
        End Get
        Set(value As Single)
            mDfpZCalibrationProjectorLensFStop = value
        End Set
    End Property

    Public Property RestrictedPixelMap As Algorithms.Intensity16
        Get
            Return mRestrictedPixelMap
        End Get
        Set(value As Algorithms.Intensity16)
            ' Accepts Nothing and stores any map without checking its size or contents.
            mRestrictedPixelMap = value
        End Set
    End Property

    Public ReadOnly Property Ttsm_Plc As TtsmPlc
        Get
            ' The property name Ttsm_Plc differs from its backing field; there is no setter, so
            ' the PLC object built in the constructor cannot be replaced.
            Return mTtsmPlc
        End Get
    End Property

    Public ReadOnly Property ScanningCamera As frmScanningCamera
        Get
            ' Always the window object built in the constructor, even if a caller has closed it.
            Return mScanningCamera
        End Get
    End Property

    ''' <summary>
    ''' Nothing until assigned; each string key maps to its own list of read results.
    ''' </summary>
    Public Property LastScanResults As Dictionary(Of String, List(Of PartTracking.PartTracker.DatamatrixReadResult))
        Get
            Return mLastScanResults
        End Get
        Set(value As Dictionary(Of String, List(Of PartTracking.PartTracker.DatamatrixReadResult)))
            ' Stores the caller's dictionary by reference, so later edits the caller makes to it,
            ' or to its lists, show through here.
            mLastScanResults = value
        End Set
    End Property

    Public Property ThermalSource As Engine.AnalysisEngine.ThermalSource_t
        Get
            Return mThermalSource
        End Get
        Set(value As Engine.AnalysisEngine.ThermalSource_t)
            ' Stored as given; this class does not use the thermal source anywhere else.
            mThermalSource = value
        End Set
    End Property

End Class
