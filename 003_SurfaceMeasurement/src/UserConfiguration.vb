' Holds the user's persisted settings as one shared object. Most values are named items in a
' property set whose defaults the constructor registers, and the typed properties cast those items
' on every read and write. Items that depend on the equipment are added once by
' AddEquipmentSpecificProperties, and their getters throw until then. Load reads the XML text,
' renames legacy element names, may turn legacy lens controller elements into a separate lens
' configuration file, parses the set and copies indexed recent-value items into lists. Save copies
' the lists back into their items, writes the set as XML and remembers the path.
Imports VelmeRel
Imports VelmeRel.Utility
Imports Velmerel.StudioControls

Public Class UserConfiguration
    'Members specific to equipment XYtheta/DFP/etc.
    Private EquipmentSpecificPropertiesAdded As Boolean
    'SRS 5.3.3.4.3 has PrevNames for ProfileRunName and ProfileOutputPath (but not for ProfileType)
    Private MaxSimulatedProfilingCameraSourceFolderNames As Integer
    ''' <summary>
    ''' In-memory copy of the profiling camera source folders. Load rebuilds it from the numbered
    ''' slot items, skipping empty slots, and Save writes it back by index. The property setter can
    ''' swap in another list object, and Load and Save then work on that one.
    ''' </summary>
    Private mRecentSimulatedProfilingCameraSourceFileFolder As New List(Of String)
    'SRS 5.1.2.2.4: handle at least 8 PrevNames for various simulated camera source folders
    Private MaxSimulatedCameraSourceFileNames As Integer
    Private MaxSimulatedCameraSourceFolderNames As Integer

    ''' <summary>
    ''' Working lists for the simulated camera source file and folder history. They are filled from
    ''' the numbered items by Load and copied back into those items by Save, so changes made between
    ''' the two calls reach the file only through Save.
    ''' </summary>
    Private mRecentSimulatedCameraSourceFile As New List(Of String)
    Private mRecentSimulatedCameraSourceFolder As New List(Of String)

    ''' <summary>
    ''' Path of the last successful Load, or of the last Save(Filename) whose write returned. The
    ''' parameterless Save writes to it and throws while it is still empty.
    ''' </summary>
    Private mPreviousFile As String

    ''' <summary>
    ''' Backing store for nearly every persisted value. Item names are plain string literals
    ''' repeated in the constructor, in each typed property and in Load and Save, so renaming one
    ''' means changing every copy of that literal.
    ''' </summary>
    Private mPropertySet As property_set

    ''' <summary>
    ''' The property set keeps only comma-separated text for this list. Load parses that text into
    ''' integers and Save joins the integers back, so the list and its item agree only straight
    ''' after one of those calls.
    ''' </summary>
    Private mActiveThermocouple As List(Of Integer)
    ''' <summary>
    ''' Auto-implemented and not backed by the property set, so it is never written to or read from
    ''' the configuration file. It is separate from the Grating property, which stores a name as
    ''' text.
    ''' </summary>
    Public Property CurrentGrating() As Algorithms.Grating
    ''' <summary>
    ''' Recent profile history lists. RecentProfile has 4 slot items, while RecentProfileRunName and
    ''' RecentProfileOutputPath have 8 each. Callers change the lists through the read-only
    ''' properties, and Save copies them into the slots.
    ''' </summary>
    Private mRecentProfile As New List(Of String)
    Private mRecentProfileRunName As New List(Of String)
    Private mRecentProfileOutputPath As New List(Of String)

    ''' <summary>
    ''' Names of profile table columns the user has hidden. Load splits the comma-separated item
    ''' text into this list and Save joins the list back with commas, so a column name that itself
    ''' contains a comma would be split in two on reload.
    ''' </summary>
    Private mProfileTableHiddenColumns As New List(Of String)

    ''' <summary>
    ''' One list per user metadata id. RecentIdList returns these by reference, and AddRecentId,
    ''' RecentIdPropertiesToList and RecentIdListToProperties all change them in place. Each id has
    ''' 8 slot items named "Recent" plus the enum name plus an index.
    ''' </summary>
    Private mRecentLotId As New List(Of String)
    Private mRecentOperatorId As New List(Of String)
    Private mRecentProductId As New List(Of String)
    Private mRecentSerialNumberId As New List(Of String)
    Private mRecentTestId As New List(Of String)

    ''' <summary>
    ''' Static singleton object
    ''' </summary>
    Private Shared mSingleton As UserConfiguration

    ''' <summary>
    ''' Turns the single DfpSavedIntensityImages choice into the separate fields of the algorithm
    ''' save options. ByRef lets the changes reach the caller's variable even if AKMSaveOptions is a
    ''' value type. Reading DfpSavedIntensityImages throws unless AddEquipmentSpecificProperties has
    ''' added that item, so call this only for the equipment types that get it.
    ''' </summary>
    Public Sub ConfigureAKMSaveOptions(ByRef settings As Algorithms.AKMSaveOptions)
        ' Any value outside the four enum members matches no Case, and then only the blank-frame
        ' compression after the Select is changed.
        Select Case DfpSavedIntensityImages
            ' Only the two Save flags are written here, so the binary, graycode and sinusoidal
            ' compression fields and the lossy quality keep whatever the caller's settings already
            ' held.
            Case DfpSavedIntensityImagesValue.None
                settings.SaveIntensity = Algorithms.AKMSaveOptions.IntensitySaveOptions.None
                settings.SaveAmplitude = Algorithms.AKMSaveOptions.AmplitudeSaveOptions.No

            ' LowQuality and HighQuality write the same fields with the same values except
            ' LossyCompressionQuality, which is 10 here and 90 for HighQuality. Each pattern type
            ' is saved one file per frame and no amplitude is saved.
            Case DfpSavedIntensityImagesValue.LowQuality
                settings.SaveIntensity = Algorithms.AKMSaveOptions.IntensitySaveOptions.Lossy
                settings.BinaryIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                settings.GraycodeIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                settings.SinusoidalIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                settings.LossyCompressionQuality = 10
                settings.SaveAmplitude = Algorithms.AKMSaveOptions.AmplitudeSaveOptions.No

            Case DfpSavedIntensityImagesValue.HighQuality
                settings.SaveIntensity = Algorithms.AKMSaveOptions.IntensitySaveOptions.Lossy
                settings.BinaryIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                settings.GraycodeIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                settings.SinusoidalIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.StandardOneFileEachFrame
                ' Only this quality number separates HighQuality from LowQuality.
                settings.LossyCompressionQuality = 90 'Bug fix: 0016718
                settings.SaveAmplitude = Algorithms.AKMSaveOptions.AmplitudeSaveOptions.No

            ' FullQuality still sets SaveIntensity to Lossy but switches every pattern type to
            ' Lossless and turns amplitude saving on. LossyCompressionQuality is not written, so
            ' the caller's earlier value stays.
            Case DfpSavedIntensityImagesValue.FullQuality
                settings.SaveIntensity = Algorithms.AKMSaveOptions.IntensitySaveOptions.Lossy
                settings.BinaryIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.Lossless
                settings.GraycodeIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.Lossless
                settings.SinusoidalIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.Lossless
                settings.SaveAmplitude = Algorithms.AKMSaveOptions.AmplitudeSaveOptions.Yes

        End Select
        ' Runs after the Select for every choice, None included, so blank frames are always marked
        ' Lossless whatever intensity option was chosen.
        settings.BlankIntensityCompression = Algorithms.AKMSaveOptions.IntensityCompressionOptions.Lossless
    End Sub

#Region "OnDemandAutosave"

    ''' <summary>
    ''' The OnDemandAutosave values live only in these fields for the life of the instance. The
    ''' constructor registers RecentOnDemandAutosaveTestId slot items, but none of the members in
    ''' this region read or write those items.
    ''' </summary>
    Private mOnDemandAutosaveEnabled As Boolean
    Public Property OnDemandAutosaveEnabled As Boolean
        Get
            Return mOnDemandAutosaveEnabled
        End Get
        Set(value As Boolean)
            mOnDemandAutosaveEnabled = value
        End Set
    End Property

    Private mOnDemandAutosaveGaugeResultsTable As Boolean
    Public Property OnDemandAutosaveGaugeResultsTable As Boolean
        Get
            Return mOnDemandAutosaveGaugeResultsTable
        End Get
        Set(value As Boolean)
            mOnDemandAutosaveGaugeResultsTable = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only property that returns the live list, so callers add and remove entries directly.
    ''' The list object itself cannot be replaced. A new instance starts with an empty list.
    ''' </summary>
    Private mRecentOnDemandAutosaveFilenameTemplate As New List(Of String)
    Public ReadOnly Property RecentOnDemandAutosaveFilenameTemplate As List(Of String)
        Get
            Return mRecentOnDemandAutosaveFilenameTemplate
        End Get
    End Property

    Private mRecentOnDemandAutosaveOutputPathTemplate As New List(Of String)
    Public ReadOnly Property RecentOnDemandAutosaveOutputPathTemplate As List(Of String)
        Get
            Return mRecentOnDemandAutosaveOutputPathTemplate
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so it can hold Nothing, a state apart from every DataFileValue member. Callers
    ''' must check HasValue before reading Value.
    ''' </summary>
    Private mOnDemandAutosaveFiletype As Nullable(Of frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue)
    Public Property OnDemandAutosaveFiletype As Nullable(Of frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue)
        Get
            Return mOnDemandAutosaveFiletype
        End Get
        Set(value As Nullable(Of frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue))
            mOnDemandAutosaveFiletype = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each instance starts with its own new selector. The setter replaces the object, and code
    ''' that kept a reference to the old one no longer sees later changes.
    ''' </summary>
    Private mImageFilesToSave As New frmMultiROIDIsplay.SaveAllDialog.ImageFileSelector
    Public Property ImageFilesToSave As frmMultiROIDIsplay.SaveAllDialog.ImageFileSelector
        Get
            Return mImageFilesToSave
        End Get
        Set(value As frmMultiROIDIsplay.SaveAllDialog.ImageFileSelector)
            mImageFilesToSave = value
        End Set
    End Property

    ''' <summary>
    ''' Like ImageFilesToSave and Metadata, a member object created with the instance and kept
    ''' outside the property set, so its contents are not part of the XML written by Save.
    ''' </summary>
    Private mRtaSettings As New AtalasoftSupport.RecipeTool.RtaSettings
    Public Property RtaSettings As AtalasoftSupport.RecipeTool.RtaSettings
        Get
            Return mRtaSettings
        End Get
        Set(value As AtalasoftSupport.RecipeTool.RtaSettings)
            mRtaSettings = value
        End Set
    End Property

    Private mMetadata As New Velmerel.StudioControls.Metadata
    Public Property Metadata As Velmerel.StudioControls.Metadata
        Get
            Return mMetadata
        End Get
        Set(value As Velmerel.StudioControls.Metadata)
            mMetadata = value
        End Set
    End Property

    ''' <summary>Kept in the property set as the pixel size's text ("w x h unit"), empty when unspecified.</summary>
    Public Property LateralResolution() As frmLateralResolution.LateralResolution
        Get
            ' CStr on the stored object gives Nothing for a missing value, and IsNullOrEmpty
            ' treats that the same as empty text, so either case returns Nothing. Any other text
            ' is parsed by the SizeF_w_length constructor, and text that constructor cannot read
            ' makes the getter fail.
            Dim text As String = CStr(mPropertySet.Item("LateralResolution").val_obj)
            Return If(String.IsNullOrEmpty(text), Nothing, New frmLateralResolution.LateralResolution(New SizeF_w_length(text)))
        End Get
        Set(ByVal Value As frmLateralResolution.LateralResolution)
            ' Nothing, or a resolution whose Value is Nothing, is stored as an empty string, which
            ' the getter reads back as Nothing. Any other value is stored through its ToString, so
            ' that format must be one the SizeF_w_length constructor can read back.
            mPropertySet.Item("LateralResolution").set(If(Value Is Nothing OrElse Value.Value Is Nothing, String.Empty, Value.Value.ToString()))
        End Set
    End Property

    ''' <summary>
    ''' Property set
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PropertySet() As property_set
        Get
            ' The typed properties, Load and Save all look items up by name in whatever set is
            ' assigned through this property, so a replacement set must carry the same item names.
            Return mPropertySet
        End Get
        Set(ByVal Value As property_set)
            mPropertySet = Value
        End Set
    End Property

    ''' <summary>
    ''' Color Saturated Pixels
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColorSaturatedPixels() As Boolean
        Get
            ' CBool converts the stored object at each read, so a value parsed from XML as text
            ' such as "True" still reads as a Boolean. The other Boolean properties below follow
            ' the same pattern.
            Return CBool(mPropertySet.Item("ColorSaturatedPixels").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ColorSaturatedPixels").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Color Dark Pixels
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColorDarkPixels() As Boolean
        Get
            Return CBool(mPropertySet.Item("ColorDarkPixels").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ColorDarkPixels").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Recipe file
    ''' Closes [SRS_5_1_1_1_3_1]
    ''' </summary>
    Public Property DefaultRecipeFile() As String
        Get
            ' DefaultRecipeFile is registered only by AddEquipmentSpecificProperties, and not for
            ' DicLeftRight or DicFrontBack, so on that equipment, or before that call, both
            ' accessors throw.
            If (mPropertySet.exists("DefaultRecipeFile") = False) Then
                Throw New Exception("'DefaultRecipeFile' property does not exist.")
            End If
            Return mPropertySet.Item("DefaultRecipeFile").val
        End Get
        Set(ByVal Value As String)
            If (mPropertySet.exists("DefaultRecipeFile") = False) Then
                Throw New Exception("'DefaultRecipeFile' property does not exist.")
            End If
            mPropertySet.Item("DefaultRecipeFile").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Gain
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Gain() As Single
        Get
            Return CSng(mPropertySet.Item("Gain").val_obj)
        End Get
        Set(ByVal Value As Single)
            ' Both ends are inclusive: 0 and 100 are stored, 100.5 or -0.1 throws. The check runs
            ' before the write, so a rejected value leaves the stored gain unchanged.
            If (Value < 0) Or (Value > 100) Then
                Throw New Exception("Invalid Gain value: allowable range is 0-100%")
            End If
            mPropertySet.Item("Gain").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Iris
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Iris() As Single
        Get
            Return CSng(mPropertySet.Item("Iris").val_obj)
        End Get
        Set(ByVal Value As Single)
            ' The same inclusive 0 to 100 rule as Gain. The default registered in the constructor
            ' is 50.
            If (Value < 0) Or (Value > 100) Then 'This is verified via the lens Status property (look in IrisNumber = CInt........)
                Throw New Exception("The allowable Iris range is 0-100%")
            End If
            mPropertySet.Item("Iris").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Configuration file for the LensController
    ''' Closes [SRS_5_1_1_5_2_6.12]
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LensControllerConfigurationFile() As String
        Get
            ' The default is an empty string. When Load converts legacy lens elements, it stores
            ' only the new file's name, without its folder.
            Return mPropertySet.Item("LensControllerConfigurationFile").Val
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("LensControllerConfigurationFile").Set(Value)
        End Set
    End Property

    ''' <summary>
    ''' SimulateLiveView
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SimulateLiveView() As Boolean
        Get
            Return CBool(mPropertySet.Item("SimulateLiveView").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("SimulateLiveView").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' OnCameraFileLoadSetPhaseAmplitude
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OnCameraFileLoadSetPhaseAmplitude() As Boolean
        Get
            Return CBool(mPropertySet.Item("OnCameraFileLoadSetPhaseAmplitude").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("OnCameraFileLoadSetPhaseAmplitude").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' OnCameraFileLoadSetROI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OnCameraFileLoadSetROI() As Boolean
        Get
            Return CBool(mPropertySet.Item("OnCameraFileLoadSetROI").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("OnCameraFileLoadSetROI").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' OnCameraFileLoadSetGratingFringeValue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OnCameraFileLoadSetGratingFringeValue() As Boolean
        Get
            Return CBool(mPropertySet.Item("OnCameraFileLoadSetGratingFringeValue").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("OnCameraFileLoadSetGratingFringeValue").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Camera Exposures
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraExposures() As Integer
        Get
            ' The default is 1, and the setter accepts any Integer without a range check.
            Return CInt(mPropertySet.Item("CameraExposures").val_obj)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CameraExposures").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Delay Per Step (ms)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DelayPerPhaseStep() As Integer
        Get
            ' The constructor gives this item range limits of 10 to 10000 with set_range_limits,
            ' and the default is 250. This setter adds no check of its own.
            Return CInt(mPropertySet.Item("DelayPerPhaseStep").val_obj)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("DelayPerPhaseStep").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Surface Units
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SurfaceUnits() As Utility.Misc.ApplicationZunits
        Get
            ' The stored value is cast back to the enum with CType, so a number read from the file
            ' that matches no member still comes back as that enum type. The default is
            ' Nanometers.
            Return CType(mPropertySet.Item("SurfaceUnits").val_obj, Utility.Misc.ApplicationZunits)
        End Get
        Set(ByVal Value As Utility.Misc.ApplicationZunits)
            mPropertySet.Item("SurfaceUnits").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' CloseAllWindowsOnAcquire
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CloseAllWindowsOnAcquire() As Boolean
        Get
            Return CBool(mPropertySet.Item("CloseAllWindowsOnAcquire").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("CloseAllWindowsOnAcquire").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' SRS 5.1.1.4.2.1
    ''' </summary>
    Public ReadOnly Property OperateClass4MotorsIndependently As Boolean
        Get
            ' Read-only here, so it changes only through Load or by editing the item in
            ' PropertySet directly. The default is False.
            Return CBool(mPropertySet.Item("OperateClass4MotorsIndependently").val_obj)
        End Get
    End Property

    Public Property InitialPosition() As Utility.Single_w_length
        Get
            ' The default is 100 millimetres. DirectCast does not convert, so the stored object
            ' must already be a Single_w_length or the getter throws InvalidCastException.
            Return DirectCast(DirectCast(mPropertySet.Item("InitialPosition").val_obj, Utility.Single_w_length), Utility.Single_w_length)
        End Get
        Set(ByVal Value As Utility.Single_w_length)
            mPropertySet.Item("InitialPosition").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Position Units
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SamplePositionUnits() As Utility.Misc.ApplicationZunits
        Get
            ' The default is Mils, and this item is one of the few the constructor marks visible.
            Return CType(mPropertySet.Item("SamplePositionUnits").val_obj, Utility.Misc.ApplicationZunits)
        End Get
        Set(ByVal Value As Utility.Misc.ApplicationZunits)
            mPropertySet.Item("SamplePositionUnits").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Position Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SamplePositionMode() As MotionControl.PositionModeValue
        Get
            Return CType(mPropertySet.Item("SamplePositionMode").val_obj, MotionControl.PositionModeValue)
        End Get
        Set(ByVal Value As MotionControl.PositionModeValue)
            mPropertySet.Item("SamplePositionMode").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Backlash Distance in mils
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SampleBacklashDistance() As Single
        Get
            ' The default is 10. The constructor's display name gives the unit as mils.
            Return CSng(mPropertySet.Item("SampleBacklashDistance").val_obj)
        End Get
        Set(ByVal Value As Single)
            mPropertySet.Item("SampleBacklashDistance").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' SampleHomeReturnDistance in mm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SampleHomeReturnDistance() As Single
        Get
            Return CSng(mPropertySet.Item("SampleHomeReturnDistance").val_obj)
        End Get
        Set(ByVal Value As Single)
            mPropertySet.Item("SampleHomeReturnDistance").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' GratingUnits
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GratingPositionUnits() As Utility.Misc.ApplicationZunits
        Get
            Return CType(mPropertySet.Item("GratingPositionUnits").val_obj, Utility.Misc.ApplicationZunits)
        End Get
        Set(ByVal Value As Utility.Misc.ApplicationZunits)
            mPropertySet.Item("GratingPositionUnits").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Grating Jog Speed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GratingJogSpeed() As MotionControl.MoveSpeedValue
        Get
            ' The default is Medium. A separate SampleJogSpeed item is also registered in the
            ' constructor, but no typed property in this class reads it.
            Return CType(mPropertySet.Item("GratingJogSpeed").val_obj, MotionControl.MoveSpeedValue)
        End Get
        Set(ByVal Value As MotionControl.MoveSpeedValue)
            mPropertySet.Item("GratingJogSpeed").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Grating Position Mode Absolute or Relative
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GratingPositionMode() As MotionControl.PositionModeValue
        Get
            ' The default is Absolute, the same as SamplePositionMode.
            Return CType(mPropertySet.Item("GratingPositionMode").val_obj, MotionControl.PositionModeValue)
        End Get
        Set(ByVal Value As MotionControl.PositionModeValue)
            mPropertySet.Item("GratingPositionMode").set(Value)
        End Set
    End Property

    Public Property GratingBacklashDistance() As Single
        Get
            Return CSng(mPropertySet.Item("GratingBacklashDistance").val_obj)
        End Get
        Set(ByVal Value As Single)
            mPropertySet.Item("GratingBacklashDistance").set(Value)
        End Set
    End Property

    Public Property GratingHomeReturnDistance() As Single
        Get
            Return CSng(mPropertySet.Item("GratingHomeReturnDistance").val_obj)
        End Get
        Set(ByVal Value As Single)
            mPropertySet.Item("GratingHomeReturnDistance").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Save Image Path
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SaveImagePath() As String
        Get
            ' The default is a Results folder under the user's Documents folder, built once when
            ' the constructor runs.
            Return CStr(mPropertySet.Item("SaveImagePath").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("SaveImagePath").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Grating Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Grating() As String
        Get
            ' Stores a grating name as text, empty by default. It is separate from CurrentGrating,
            ' which holds an object and is not persisted.
            Return CStr(mPropertySet.Item("Grating").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("Grating").set(Value)
        End Set
    End Property

    Public Property ActiveThermocouple() As List(Of Integer)
        Get
            ' Returns the live list. Load clears and refills whatever list is assigned here, and
            ' Save reads it, so a list assigned through the setter becomes the one that is loaded
            ' and saved.
            Return mActiveThermocouple
        End Get
        Set(ByVal Value As List(Of Integer))
            mActiveThermocouple = Value
        End Set
    End Property

    ''' <summary>
    ''' Control criteria
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ControlCriteria() As Engine.ThermalProfiler.ControlCriteria_t
        Get
            ' The default is StartOfDwell, and the value is cast to the enum on each read.
            Return CType(mPropertySet.Item("ControlCriteria").val_obj, Engine.ThermalProfiler.ControlCriteria_t)
        End Get
        Set(ByVal Value As Engine.ThermalProfiler.ControlCriteria_t)
            mPropertySet.Item("ControlCriteria").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Error band in Celsius
    ''' </summary>
    Public Property ErrorBand As Utility.Single_w_temperature
        Get
            ' The default is 0 degrees Celsius. CType here needs the stored object to be a
            ' Single_w_temperature or convertible to one.
            Return CType(mPropertySet.Item("ErrorBand").val_obj, Utility.Single_w_temperature)
        End Get
        Set(ByVal Value As Utility.Single_w_temperature)
            mPropertySet.Item("ErrorBand").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' See blower control flowcharts for full logic of controlling blower and exhaust gate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BlowerExhaustGateConfiguration() As ThermalProfile.BlowerExhaustGateBehaviorValue
        Get
            Return CType(mPropertySet.Item("BlowerExhaustGateConfiguration").val_obj, ThermalProfile.BlowerExhaustGateBehaviorValue)
        End Get
        Set(ByVal Value As ThermalProfile.BlowerExhaustGateBehaviorValue)
            mPropertySet.Item("BlowerExhaustGateConfiguration").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Allowable rate of cooling while heating
    ''' When current heater output exceeds this value, the exhaust gate will remain closed
    ''' when there is a command to open the exhaust gate (if applicable)
    ''' </summary>
    ''' <value></value>
    ''' <returns>returns percentage - 0 to 100</returns>
    ''' <remarks></remarks>
    Public Property AllowExhaustOnWhileHeatingLimit() As Integer
        Get
            ' The default is 0. Unlike PowerOutputLimit, the setter accepts any Integer.
            Return CInt(mPropertySet.Item("AllowExhaustOnWhileHeatingLimit").val_obj)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("AllowExhaustOnWhileHeatingLimit").set(Value)
        End Set
    End Property

    Public Property ThermocoupleResponseMode() As ThermalProfile.ThermocoupleResponseModeValue
        Get
            Return CType(mPropertySet.Item("ThermocoupleResponseMode").val_obj, ThermalProfile.ThermocoupleResponseModeValue)
        End Get
        Set(ByVal Value As ThermalProfile.ThermocoupleResponseModeValue)
            mPropertySet.Item("ThermocoupleResponseMode").set(Value)
        End Set
    End Property

    Public Property LowerSampleWhileHeating() As Boolean
        Get
            Return CBool(mPropertySet.Item("LowerSampleWhileHeating").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("LowerSampleWhileHeating").set(Value)
        End Set
    End Property

    Public Property LoweringDistance() As Utility.Single_w_length
        Get
            ' Load checks this value and replaces it with 100 mils when the stored length rounds
            ' below 1, so a zero or fractional distance will not survive a reload.
            Return DirectCast(DirectCast(mPropertySet.Item("LoweringDistance").val_obj, Utility.Single_w_length), Utility.Single_w_length)
        End Get
        Set(ByVal Value As Utility.Single_w_length)
            mPropertySet.Item("LoweringDistance").set(Value)
        End Set
    End Property

    Public Property LoweringSpeed() As Utility.Single_w_length
        Get
            Return DirectCast(DirectCast(mPropertySet.Item("LoweringSpeed").val_obj, Utility.Single_w_length), Utility.Single_w_length)
        End Get
        Set(ByVal Value As Utility.Single_w_length)
            mPropertySet.Item("LoweringSpeed").set(Value)
        End Set
    End Property

    Public Property OpenProfilePath() As String
        Get
            ' The default is a Profiles folder under the user's Documents folder.
            Return CStr(mPropertySet.Item("OpenProfilePath").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("OpenProfilePath").set(Value)
        End Set
    End Property

    Public Property OutputPath() As String
        Get
            Return CStr(mPropertySet.Item("OutputPath").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("OutputPath").set(Value)
        End Set
    End Property

    Public Property ProfileOutputFileFormat() As frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue
        Get
            ' The default is HDF. The same enum type is used, as Nullable, by
            ' OnDemandAutosaveFiletype.
            Return CType(mPropertySet.Item("ProfileOutputFileFormat").val_obj, frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue)
        End Get
        Set(ByVal Value As frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue)
            mPropertySet.Item("ProfileOutputFileFormat").set(Value)
        End Set
    End Property

    Public Property ProfileTableAutoScroll() As Boolean
        Get
            Return CBool(mPropertySet.Item("ProfileTableAutoScroll").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ProfileTableAutoScroll").set(Value)
        End Set
    End Property

    Public ReadOnly Property ProfileTableHiddenColumns() As List(Of String)
        Get
            ' Live list, read-only as a property. Save joins it with commas into the
            ' ProfileTableHiddenColumns item, and an empty list is stored as an empty string.
            Return mProfileTableHiddenColumns
        End Get
    End Property

    Public ReadOnly Property RecentProfileRunName() As List(Of String)
        Get
            ' Live list. Save copies entries by index into 8 slot items, so any entry past index 7
            ' has no slot and is not saved.
            Return mRecentProfileRunName
        End Get
    End Property

    Public ReadOnly Property RecentProfileOutputPath() As List(Of String)
        Get
            Return mRecentProfileOutputPath
        End Get
    End Property

    Public ReadOnly Property RecentProfile() As List(Of String)
        Get
            ' Live list with only 4 slot items. Save clears slots past the list's count, and
            ' entries past index 3 are not saved.
            Return mRecentProfile
        End Get
    End Property

    ''' <summary>
    ''' Keeps the id's recent list in most-recent-first order, without repeats, at no more than 8
    ''' entries. For example, with the list A, B, C, adding B gives B, A, C. Adding X to a full list
    ''' of 8 drops the last entry and puts X first. The list is changed in place through
    ''' RecentIdList, and ids it does not handle throw.
    ''' </summary>
    Public Sub AddRecentId(Id As Algorithms.AcquisitionInfo.UserMetadataProperty, value As String)
        ' Nothing, empty text and text of spaces only are rejected before the list is touched. The
        ' message uses the enum name, for example "LotId cannot be empty."
        If String.IsNullOrWhiteSpace(value) Then
            Throw New Exception(String.Format("{0} cannot be empty.", Id.ToString))
        End If
        Dim list = RecentIdList(Id)
        ' The match is exact and case-sensitive, so "lot1" and "LOT1" count as two entries.
        Dim i = list.IndexOf(value)
        If i > -1 Then
            list.RemoveAt(i)
        End If
        ' Trims a full list only when its count is exactly 8, which is what the 8 slot items
        ' loaded by Load allow.
        If list.Count = 8 Then
            list.RemoveAt(7)
        End If
        list.Insert(0, value)
    End Sub

    Public Property RecentSimulatedCameraSourceFile() As List(Of String)
        Get
            ' The setter replaces the list object. Load then clears and refills the new one in
            ' place, and Save writes from it.
            Return mRecentSimulatedCameraSourceFile
        End Get
        Set(ByVal Value As List(Of String))
            mRecentSimulatedCameraSourceFile = Value
        End Set
    End Property

    Public Property RecentSimulatedCameraSourceFolder() As List(Of String)
        Get
            Return mRecentSimulatedCameraSourceFolder
        End Get
        Set(ByVal Value As List(Of String))
            mRecentSimulatedCameraSourceFolder = Value
        End Set
    End Property

    Public Property RecentSimulatedProfilingCameraSourceFileFolder() As List(Of String)
        Get
            Return mRecentSimulatedProfilingCameraSourceFileFolder
        End Get
        Set(ByVal Value As List(Of String))
            mRecentSimulatedProfilingCameraSourceFileFolder = Value
        End Set
    End Property

    Public Property CompensateForFrameWarpageDuringProfile As Boolean
        Get
            ' The default is False. The slope used when compensation is on is the next property.
            Return CBool(mPropertySet.Item("CompensateForFrameWarpageDuringProfile").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("CompensateForFrameWarpageDuringProfile").set(Value)
        End Set
    End Property

    Public Property FrameWarpageCompensation_SlopePerDegreeC As Utility.Single_w_length
        Get
            ' The default is 0.3 mil per degree Celsius. The double DirectCast needs the stored
            ' object to be exactly a Single_w_length or a derived type.
            Return DirectCast(DirectCast(mPropertySet.Item("FrameWarpageCompensation_SlopePerDegreeC").val_obj, Utility.Single_w_length), Utility.Single_w_length)
        End Get
        Set(ByVal Value As Utility.Single_w_length)
            mPropertySet.Item("FrameWarpageCompensation_SlopePerDegreeC").set(Value)
        End Set
    End Property

    Public Property PidPowerMode As Devices.AXP_PLC.PidPowerModeEnum
        Get
            ' The default is Standard, and the stored value is cast to the enum on each read.
            Return CType(mPropertySet.Item("PidPowerMode").val_obj, Devices.AXP_PLC.PidPowerModeEnum)
        End Get
        Set(ByVal Value As Devices.AXP_PLC.PidPowerModeEnum)
            mPropertySet.Item("PidPowerMode").set(Value)
        End Set
    End Property

    Public Property TopHeaterActive As Boolean
        Get
            Return CBool(mPropertySet.Item("TopHeaterActive").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("TopHeaterActive").set(Value)
        End Set
    End Property

    Public Property TopHeaterSetpointOffset As Utility.Single_w_temperature
        Get
            ' DirectCast does no conversion, so the stored object must already be a
            ' Single_w_temperature, and Nothing passes through as Nothing. The default is 0
            ' degrees Celsius.
            Return DirectCast(mPropertySet.Item("TopHeaterSetpointOffset").val_obj, Utility.Single_w_temperature)
        End Get
        Set(ByVal Value As Utility.Single_w_temperature)
            mPropertySet.Item("TopHeaterSetpointOffset").set(Value)
        End Set
    End Property

    Public Property TopHeaterFeedbackThermocouple As ThermalProfile.InputProfileStep.FeedbackThermocoupleValue
        Get
            ' The default is the enum member Mode.
            Return CType(mPropertySet.Item("TopHeaterFeedbackThermocouple").val_obj, ThermalProfile.InputProfileStep.FeedbackThermocoupleValue)
        End Get
        Set(ByVal Value As ThermalProfile.InputProfileStep.FeedbackThermocoupleValue)
            mPropertySet.Item("TopHeaterFeedbackThermocouple").set(Value)
        End Set
    End Property

    Public Property PowerOutputLimit As Integer
        Get
            Return CType(mPropertySet.Item("PowerOutputLimit").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            ' Inclusive range of 0 to 100. The default is 100, and a rejected value leaves the
            ' stored limit unchanged.
            If (Value < 0) Or (Value > 100) Then
                Throw New Exception("Invalid PowerOutputLimit value.")
            End If
            mPropertySet.Item("PowerOutputLimit").set(Value)
        End Set
    End Property

    Public Property OvenPerformance As frmThermalProfiler.AXP2OvenPerformanceValue
        Get
            Return CType(mPropertySet.Item("OvenPerformance").val_obj, frmThermalProfiler.AXP2OvenPerformanceValue)
        End Get
        Set(ByVal Value As frmThermalProfiler.AXP2OvenPerformanceValue)
            mPropertySet.Item("OvenPerformance").set(Value)
        End Set
    End Property

    Public Property BottomOuterHeaterCustomMaxPower As Integer
        Get
            Return CType(mPropertySet.Item("BottomOuterHeaterCustomMaxPower").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            ' Same inclusive 0 to 100 check as PowerOutputLimit. The default is 75, while the
            ' inner heater defaults to 50.
            If (Value < 0) Or (Value > 100) Then
                Throw New Exception("Invalid BottomOuterHeaterCustomMaxPower value.")
            End If
            mPropertySet.Item("BottomOuterHeaterCustomMaxPower").set(Value)
        End Set
    End Property

    Public Property BottomInnerHeaterCustomMaxPower As Integer
        Get
            Return CType(mPropertySet.Item("BottomInnerHeaterCustomMaxPower").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            If (Value < 0) Or (Value > 100) Then
                Throw New Exception("Invalid BottomInnerHeaterCustomMaxPower value.")
            End If
            mPropertySet.Item("BottomInnerHeaterCustomMaxPower").set(Value)
        End Set
    End Property

    Public Property ExhaustOnNagAtProfileStart As Boolean
        Get
            Return CBool(mPropertySet.Item("ExhaustOnNagAtProfileStart").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ExhaustOnNagAtProfileStart").set(Value)
        End Set
    End Property

    Public Property SimulatedThermocoupleReadingOffset() As Integer
        Get
            ' Read from the item's val member and converted implicitly to Integer. The setter
            ' allows -20 to 20 inclusive, and the default is 0.
            Return mPropertySet.Item("SimulatedThermocoupleReadingOffset").val
        End Get
        Set(ByVal Value As Integer)
            If (Value < -20) Or (Value > 20) Then
                Throw New Exception("SimulatedThermocoupleReadingOffset allowable range is -20 to 20.")
            End If
            mPropertySet.Item("SimulatedThermocoupleReadingOffset").set(Value)
        End Set
    End Property

    Public Property SimulatedThermocoupleRandomness() As Integer
        Get
            Return mPropertySet.Item("SimulatedThermocoupleRandomness").val
        End Get
        Set(ByVal Value As Integer)
            ' Allowed range is 0 to 20 inclusive, so negative randomness is rejected. The default
            ' is 1.
            If (Value < 0) Or (Value > 20) Then
                Throw New Exception("SimulatedThermocoupleRandomness allowable range is 0 to 20.")
            End If
            mPropertySet.Item("SimulatedThermocoupleRandomness").set(Value)
        End Set
    End Property

    Public Property TimePerProfileStep As Utility.Single_w_time
        Get
            ' The default is 1 second, and the stored object must be a Single_w_time for the
            ' DirectCast to succeed.
            Return DirectCast(mPropertySet.Item("TimePerProfileStep").val_obj, Utility.Single_w_time)
        End Get
        Set(ByVal Value As Utility.Single_w_time)
            mPropertySet.Item("TimePerProfileStep").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets projector color
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProjectorColor() As Drawing.Color
        Get
            ' Color is a structure, so Return Nothing gives the default Color, the same as
            ' Color.Empty, when no value is stored.
            Dim val = mPropertySet.Item("ProjectorColor").val_obj
            If (val Is Nothing) Then Return Nothing
            Return DirectCast(val, Drawing.Color)
        End Get
        Set(ByVal Value As Drawing.Color)
            mPropertySet.Item("ProjectorColor").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets Use of Graycode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseGraycode() As Boolean
        Get
            Return CBool(mPropertySet.Item("UseGraycode").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("UseGraycode").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets Projector window location
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProjectorWindow() As Drawing.Rectangle
        Get
            ' Return Nothing gives a default Rectangle with all four values 0 when no value is
            ' stored.
            Dim val = mPropertySet.Item("ProjectorWindow").val_obj
            If (val Is Nothing) Then Return Nothing
            Return DirectCast(val, Drawing.Rectangle)
        End Get
        Set(ByVal Value As Drawing.Rectangle)
            mPropertySet.Item("ProjectorWindow").set(Value)
        End Set
    End Property

    Public Property DfpCustomLiveViewImageFilename() As String
        Get
            Return CStr(mPropertySet.Item("DfpCustomLiveViewImageFilename").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("DfpCustomLiveViewImageFilename").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Absolute angle of projector straight-on position
    ''' </summary>
    Public Property DfpProjectorPositionAbsoluteAngle As Single
        Get
            ' This item is added only when AddEquipmentSpecificProperties runs for Dfp equipment,
            ' with a default of 8. On any other equipment both accessors throw.
            If (mPropertySet.exists("DfpProjectorPositionAbsoluteAngle") = False) Then
                Throw New Exception("'DfpProjectorPositionAbsoluteAngle' property does not exist.")
            End If
            Return mPropertySet.Item("DfpProjectorPositionAbsoluteAngle").val
        End Get
        Set(ByVal Value As Single)
            If (mPropertySet.exists("DfpProjectorPositionAbsoluteAngle") = False) Then
                Throw New Exception("'DfpProjectorPositionAbsoluteAngle' property does not exist.")
            End If
            mPropertySet.Item("DfpProjectorPositionAbsoluteAngle").set(Value)
        End Set
    End Property

    Public Property DfpProjectorPositionController() As String
        Get
            ' Added, empty by default, for DicQuadrant, DicTopBottom, DicStereo, Dfp and
            ' DfpFrontBack. Both accessors throw elsewhere or before
            ' AddEquipmentSpecificProperties runs.
            If (mPropertySet.exists("DfpProjectorPositionController") = False) Then
                Throw New Exception("'DfpProjectorPositionController' property does not exist.")
            End If
            Return mPropertySet.Item("DfpProjectorPositionController").val
        End Get
        Set(ByVal Value As String)
            If (mPropertySet.exists("DfpProjectorPositionController") = False) Then
                Throw New Exception("'DfpProjectorPositionController' property does not exist.")
            End If
            mPropertySet.Item("DfpProjectorPositionController").set(Value)
        End Set
    End Property

    Public Property DfpCameraHighBitDepth() As Boolean
        Get
            ' Added only when the equipment's enum name contains "dfp" in any letter case, with a
            ' default of True.
            If (mPropertySet.exists("DfpCameraHighBitDepth") = False) Then
                Throw New Exception("'DfpCameraHighBitDepth' property does not exist.")
            End If
            Return CBool(mPropertySet.Item("DfpCameraHighBitDepth").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            If (mPropertySet.exists("DfpCameraHighBitDepth") = False) Then
                Throw New Exception("'DfpCameraHighBitDepth' property does not exist.")
            End If
            mPropertySet.Item("DfpCameraHighBitDepth").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored by member name, not by number, so members can be reordered safely, but renaming one
    ''' makes stored values with the old name fail to parse.
    ''' </summary>
    Public Enum DfpSavedIntensityImagesValue
        None
        LowQuality
        HighQuality
        FullQuality
    End Enum
    Public Property DfpSavedIntensityImages() As DfpSavedIntensityImagesValue
        Get
            If (mPropertySet.exists("DfpSavedIntensityImages") = False) Then
                Throw New Exception("'DfpSavedIntensityImages' property does not exist.")
            End If
            ' Enum.Parse is case-sensitive here, so stored text that names no member, such as
            ' "highquality" or an empty string, throws an ArgumentException.
            Return CType([Enum].Parse(GetType(DfpSavedIntensityImagesValue), mPropertySet.Item("DfpSavedIntensityImages").val), DfpSavedIntensityImagesValue)
        End Get
        Set(ByVal value As DfpSavedIntensityImagesValue)
            If (mPropertySet.exists("DfpSavedIntensityImages") = False) Then
                Throw New Exception("'DfpSavedIntensityImages' property does not exist.")
            End If
            ' Stores the member name, for example "HighQuality", to match how the getter parses
            ' it.
            mPropertySet.Item("DfpSavedIntensityImages").set(value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Members carry explicit values, so any code that stores or passes these as integers must use
    ''' those numbers, not member positions.
    ''' </summary>
    Public Enum DFPPhaseAlgorithmValue
        NineStep = 7
        RandomShift = 8
    End Enum


    ''' <summary>
    ''' Get/set DFP integer Framerate
    ''' </summary>
    Public Property DfpProjectorFramerate() As Integer
        Get
            If (mPropertySet.exists("DfpProjectorFramerate") = False) Then
                Throw New Exception("'DfpProjectorFramerate' property does not exist.")
            End If
            Return mPropertySet.Item("DfpProjectorFramerate").val
        End Get
        Set(ByVal Value As Integer)
            If (mPropertySet.exists("DfpProjectorFramerate") = False) Then Throw New Exception("'DfpProjectorFramerate' property does not exist.")
            ' The allowed range comes from frmDfpSettings.ProjectionFramerateRange and both ends
            ' are inclusive. For a range of 1 to 30, 30 is stored and 31 throws, with a message
            ' giving both limits in fps.
            Dim FramerateRange = frmDfpSettings.ProjectionFramerateRange
            If (Value < FramerateRange.Min.val) OrElse (Value > FramerateRange.Max.val) Then
                Throw New Exception("'DfpProjectorFramerate' cannot be set to " & Value & "." & vbLf & "The allowable range is " & FramerateRange.Min.val & " - " & FramerateRange.Max.val & " fps.")
            End If
            mPropertySet.Item("DfpProjectorFramerate").set(Value)
        End Set
    End Property


    ''' <summary>
    ''' Camera width (pixels)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraWidth() As Integer
        Get
            ' CType converts the stored object to Integer, so a whole number held as text is
            ' accepted. The setter has no range check, and the same holds for the other camera and
            ' pattern integers below.
            Return CType(mPropertySet.Item("CameraWidth").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CameraWidth").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Camera height (pixels)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraHeight() As Integer
        Get
            Return CType(mPropertySet.Item("CameraHeight").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CameraHeight").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Camera bits per pixel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraBpp() As Integer
        Get
            Return CType(mPropertySet.Item("CameraBpp").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CameraBpp").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Camera frames behind projector
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraFramesBehindProjector() As Integer
        Get
            Return CType(mPropertySet.Item("CameraFramesBehindProjector").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CameraFramesBehindProjector").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Hardware trigger
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HardwareTrigger() As Boolean
        Get
            Return CBool(mPropertySet.Item("HardwareTrigger").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("HardwareTrigger").set(Value)
        End Set
    End Property

    Public Property ProjectorOrientation() As Integer
        Get
            Return CType(mPropertySet.Item("ProjectorOrientation").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("ProjectorOrientation").set(Value)
        End Set
    End Property

    Public Property ProjectorFlip() As Boolean
        Get
            Return CBool(mPropertySet.Item("ProjectorFlip").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ProjectorFlip").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Number of micromirror settings used to phase shift each pattern
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PatternNumberOfSteps() As Integer
        Get
            Return CType(mPropertySet.Item("PatternNumberOfSteps").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("PatternNumberOfSteps").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Pattern frequency (2, 4, 8, 16, 32)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PatternFrequency() As Integer
        Get
            Return CType(mPropertySet.Item("PatternFrequency").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("PatternFrequency").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Pattern Phase Shift (0-127, increments of 1)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PatternPhaseShift() As Integer
        Get
            Return CType(mPropertySet.Item("PatternPhaseShift").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("PatternPhaseShift").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Capture delay (5-100 micromirror cycles)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CaptureDelay() As Integer
        Get
            Return CType(mPropertySet.Item("CaptureDelay").val_obj, Integer)
        End Get
        Set(ByVal Value As Integer)
            mPropertySet.Item("CaptureDelay").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' Use of Graycode textures
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseGraycodeTextures() As Boolean
        Get
            Return CBool(mPropertySet.Item("UseGraycodeTextures").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("UseGraycodeTextures").set(Value)
        End Set
    End Property

    Public Property AlignmentGridVisible() As Boolean
        Get
            ' Read from val and converted implicitly to Boolean. The default registered in the
            ' constructor is True.
            Return mPropertySet.Item("AlignmentGridVisible").val
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("AlignmentGridVisible").set(Value)
        End Set
    End Property

    ''' <summary>
    ''' The fringe value of the current grating in use (In microns)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FringeValue() As Double
        Get
            ' CDbl converts the stored object, so numeric text is accepted as well as a number.
            Return CDbl(mPropertySet.Item("FringeValue").val_obj)
        End Get
        Set(ByVal Value As Double)
            mPropertySet.Item("FringeValue").set(Value)
        End Set
    End Property

    'Find which coefficients path the current unit is using
    Public Property CoefficientsPath() As String
        Get
            ' Added only for DicQuadrant, DicTopBottom, DicStereo, Dfp and DfpFrontBack. Its
            ' default path keeps a {0} format placeholder unfilled, for the code that reads the
            ' value to fill in.
            Return CStr(mPropertySet.Item("CoefficientsPath").val_obj)
        End Get
        Set(ByVal Value As String)
            mPropertySet.Item("CoefficientsPath").set(Value)
        End Set
    End Property

    ' Added parameters for 3D graphing
    Public Property Show3DGraph() As Boolean
        Get
            Return CBool(mPropertySet.Item("Show3DGraph").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("Show3DGraph").set(Value)
        End Set
    End Property

    Public Property ShowGraphAxesInPixels() As Boolean
        Get
            Return CBool(mPropertySet.Item("ShowGraphAxesInPixels").val_obj)
        End Get
        Set(ByVal Value As Boolean)
            mPropertySet.Item("ShowGraphAxesInPixels").set(Value)
        End Set
    End Property

    Public Property LastSaveTrackedPartsDestinationFolder As String
        Get
            Return mPropertySet.Item("LastSaveTrackedPartsDestinationFolder").val
        End Get
        Set(Value As String)
            ' Nothing and whitespace-only text are stored as an empty string, so the getter never
            ' returns spaces the user typed by mistake. The next property follows the same rule.
            If String.IsNullOrWhiteSpace(Value) Then
                Value = String.Empty
            End If
            mPropertySet.Item("LastSaveTrackedPartsDestinationFolder").set(Value)
        End Set
    End Property

    Public Property LastSaveTrackedPartsFilenameTemplate As String
        Get
            Return mPropertySet.Item("LastSaveTrackedPartsFilenameTemplate").val
        End Get
        Set(Value As String)
            If String.IsNullOrWhiteSpace(Value) Then
                Value = String.Empty
            End If
            mPropertySet.Item("LastSaveTrackedPartsFilenameTemplate").set(Value)
        End Set
    End Property

    Public Property Iris2() As Single
        Get
            ' Added only for DicFrontBack and DicLeftRight, with a default of 50. The setter
            ' applies the same inclusive 0 to 100 rule as Iris.
            Return CSng(mPropertySet.Item("Iris2").val_obj)
        End Get
        Set(ByVal Value As Single)
            If (Value < 0) Or (Value > 100) Then 'This is verified via the lens Status property (look in IrisNumber = CInt(........)
                Throw New Exception("The allowable Iris2 range is 0-100%")
            End If
            mPropertySet.Item("Iris2").set(Value)
        End Set
    End Property


    ''' <summary>
    ''' Protected, so other code gets the shared instance through Singleton. Registers the default
    ''' value, category and visibility of each equipment-independent item. Load can only supply
    ''' values over these defaults, and the typed getters expect these names to exist.
    ''' </summary>
    Protected Sub New()

        ' The set's name matches the name Load passes to from_xml_str and the name Save writes
        ' under.
        mPropertySet = New property_set
        mPropertySet.name = "UserConfiguration"

        'Optical Group
        Dim pitm As New property_item("ColorSaturatedPixels", True)
        ' Most items are hidden from the property grid through gui_visible False; only a few, such
        ' as the position units and graph options, are shown to the user.
        pitm.gui_category = "Optical"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ColorDarkPixels", True)
        pitm.gui_category = "Optical"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("Iris", 50.0F)
        pitm.gui_category = "Optical"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("Gain", 0.0F)
        pitm.gui_category = "Optical"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        'Per SRS 5.1.1.5.2
        'Default set to an empty string to avoid LensController backwards compatiblity with the UserConfiguration file.
        'VelmeRel.Engine.AnalysisEngine.ConfigureLensController converts the values in the User Configuration file to an xml LensControllerConfiguration and assigns the filename to this parameter.
        'This parameter is then used by VelmeRel.Engine.AnalysisEngine.ConfigureLensController to configure the LensController.
        'Notes: under ideal usage - if this parameter is set to a valid file, then no LensController backwards compatibility with the UserConfiguration file occurs.
        pitm = New property_item("LensControllerConfigurationFile", String.Empty)
        pitm.gui_category = "Optical"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        'Simulation Group
        pitm = New property_item("SimulateLiveView", False)
        pitm.gui_category = "Simulation"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OnCameraFileLoadSetPhaseAmplitude", True)
        pitm.gui_category = "Simulation"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OnCameraFileLoadSetROI", True)
        pitm.gui_category = "Simulation"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OnCameraFileLoadSetGratingFringeValue", True)
        pitm.gui_category = "Simulation"
        pitm.gui_visible = False
        mPropertySet.add(pitm)


        'Window Management Group
        pitm = New property_item("CloseAllWindowsOnAcquire", True)
        ' Gets a display name and a category but no gui_visible setting, so it keeps the
        ' property_item default for visibility.
        pitm.gui_category = "Window Management"
        pitm.gui_displayname = "Close All Windows On Acquire"
        mPropertySet.add(pitm)


        'Sample Motion Group
        pitm = New property_item("OperateClass4MotorsIndependently", False)
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("SamplePositionMode", CType(MotionControl.PositionModeValue.Absolute, MotionControl.PositionModeValue))
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        ' Registered with a default of Medium but read by no typed property in this class.
        pitm = New property_item("SampleJogSpeed", CType(MotionControl.MoveSpeedValue.Medium, MotionControl.MoveSpeedValue))
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("SamplePositionUnits", CType(Utility.Misc.ApplicationZunits.Mils, Utility.Misc.ApplicationZunits))
        pitm.gui_displayname = "Position Units"
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = True
        mPropertySet.add(pitm)

        pitm = New property_item("SampleBacklashDistance", 10.0F)
        pitm.gui_displayname = "Backlash Distance (mils)"
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("SampleHomeReturnDistance", 0.0F)
        pitm.gui_displayname = "Home Return Distance (mils)"
        pitm.gui_category = "Sample Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)


        'Grating Motion Group
        pitm = New property_item("GratingPositionMode", CType(MotionControl.PositionModeValue.Absolute, MotionControl.PositionModeValue))
        pitm.gui_displayname = "Position Mode"
        pitm.gui_category = "Grating Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("GratingHomeReturnDistance", 0.0F)
        pitm.gui_displayname = "Home Return Distance (mils)"
        pitm.gui_category = "Grating Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("GratingBacklashDistance", 10.0F)
        pitm.gui_displayname = "Backlash Distance (mils)"
        pitm.gui_category = "Grating Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("GratingJogSpeed", CType(MotionControl.MoveSpeedValue.Medium, MotionControl.MoveSpeedValue))
        pitm.gui_displayname = "Jog Speed"
        pitm.gui_category = "Grating Motion"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("GratingPositionUnits", CType(Utility.Misc.ApplicationZunits.Mils, Utility.Misc.ApplicationZunits))
        pitm.gui_displayname = "Position Units"
        pitm.gui_category = "Grating Motion"
        pitm.gui_visible = True
        mPropertySet.add(pitm)


        'Acquisition Group
        'Initial Position in mm
        pitm = New property_item("InitialPosition", New Utility.Single_w_length(100.0F, Utility.units.length.millimeter))
        ' Has no gui_category, unlike the items around it.
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("CameraExposures", 1)
        pitm.gui_category = "Acquisition"
        pitm.gui_displayname = "Camera Exposures"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("DelayPerPhaseStep", 250) '250% processor speed is 2.66 seconds per frame = 320 ms
        ' Limits the item to 10 to 10000 with set_range_limits. This is the only item in the
        ' constructor given a range this way.
        pitm.set_range_limits(10, 10000)
        pitm.gui_category = "Acquisition"
        pitm.gui_displayname = "Delay Per Step (ms)"
        mPropertySet.add(pitm)

        pitm = New property_item("LateralResolution", String.Empty)
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        ' Save Image Path
        pitm = New property_item("SaveImagePath", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Velmerel\Surface Measurement\Results")
        ' Placed under the user's Documents folder when the constructor runs, so the default
        ' follows the account that creates the instance.
        pitm.gui_visible = False
        pitm.gui_category = "Acquisition"
        mPropertySet.add(pitm)

        ' Grating, unset
        pitm = New property_item("Grating", String.Empty)
        pitm.gui_visible = False
        pitm.gui_category = "Acquisition"
        mPropertySet.add(pitm)


        'Analysis Group
        pitm = New property_item("SurfaceUnits", CType(Utility.Misc.ApplicationZunits.Nanometers, Utility.Misc.ApplicationZunits))
        pitm.gui_category = "Analysis"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        ' Added parameters for 3D graphing
        pitm = New property_item("Show3DGraph", True)
        pitm.gui_displayname = "Show 3D Graph"
        pitm.gui_category = "Analysis"
        pitm.gui_visible = True
        mPropertySet.add(pitm)

        pitm = New property_item("ShowGraphAxesInPixels", False)
        pitm.gui_displayname = "Show Graph Axes In Pixels"
        pitm.gui_category = "Analysis"
        pitm.gui_visible = True
        mPropertySet.add(pitm)


        'Thermal Profiler Group
        'Profile Table
        pitm = New property_item("ProfileOutputFileFormat", frmMultiROIDIsplay.SaveAllDialog.DataFileSelector.DataFileValue.HDF)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ProfileTableAutoScroll", True)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        'hidden columns list
        pitm = New property_item("ProfileTableHiddenColumns", String.Empty)
        ' Empty text means no hidden columns. Load splits non-empty text on commas into
        ' mProfileTableHiddenColumns.
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        'Thermocouples property page
        'ActiveThermocouple is a comma delimitated string. Values can be -1, x, z or any combination of 0 to the current length of the list
        mActiveThermocouple = New List(Of Integer)
        pitm = New property_item("ActiveThermocouple", String.Empty)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ControlCriteria", CType(Engine.ThermalProfiler.ControlCriteria_t.StartOfDwell, Engine.ThermalProfiler.ControlCriteria_t))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ErrorBand", New Utility.Single_w_temperature(0.0F, Utility.units.temperature.celsius))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("BlowerExhaustGateConfiguration", CType(ThermalProfile.BlowerExhaustGateBehaviorValue.Automatic, ThermalProfile.BlowerExhaustGateBehaviorValue))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("AllowExhaustOnWhileHeatingLimit", 0)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ThermocoupleResponseMode", CType(ThermalProfile.ThermocoupleResponseModeValue.ManifoldByRegion, ThermalProfile.ThermocoupleResponseModeValue))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("TimePerProfileStep", New Utility.Single_w_time(1.0F, Utility.units.time.second))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("PowerOutputLimit", 100)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OutputPath", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Velmerel\Surface Measurement\Results")
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OpenProfilePath", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Velmerel\Thermal Profiler\Profiles")
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("CompensateForFrameWarpageDuringProfile", False)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("FrameWarpageCompensation_SlopePerDegreeC", New Utility.Single_w_length(0.3F, Utility.units.length.mil)) 'default to 0.3mils/Celcius
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("PidPowerMode", CType(Devices.AXP_PLC.PidPowerModeEnum.Standard, Devices.AXP_PLC.PidPowerModeEnum))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("LowerSampleWhileHeating", False)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("LoweringDistance", New Utility.Single_w_length(100.0F, Utility.units.length.mil))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("LoweringSpeed", New Utility.Single_w_length(60.0F, Utility.units.length.mil))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("TopHeaterActive", True)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("TopHeaterSetpointOffset", New Utility.Single_w_temperature(0.0F, Utility.units.temperature.celsius))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("TopHeaterFeedbackThermocouple", CType(ThermalProfile.InputProfileStep.FeedbackThermocoupleValue.Mode, ThermalProfile.InputProfileStep.FeedbackThermocoupleValue))
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("OvenPerformance", frmThermalProfiler.AXP2OvenPerformanceValue.Standard)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("BottomInnerHeaterCustomMaxPower", 50)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("BottomOuterHeaterCustomMaxPower", 75)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("ExhaustOnNagAtProfileStart", False)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("SimulatedThermocoupleReadingOffset", 0)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New property_item("SimulatedThermocoupleRandomness", 1)
        pitm.gui_category = "Thermal Profiling"
        pitm.gui_visible = False
        mPropertySet.add(pitm)


        ' Registers slots RecentProfileRunName0 through RecentProfileRunName7, all empty. Load
        ' reads slots from index 0 until a name is missing, and Save writes by the same index, so
        ' the count here caps how many recent run names are kept.
        For i = 0 To 7 '8 to match the gui and as required by 5.3.3.4.3
            pitm = New property_item("RecentProfileRunName" & i.ToString, String.Empty)
            pitm.gui_category = "Thermal Profiling"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        For i = 0 To 7 '8 to match the gui and as required by 5.3.3.4.3
            pitm = New property_item("RecentProfileOutputPath" & i.ToString, String.Empty)
            pitm.gui_category = "Thermal Profiling"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        ' Only 4 slots are registered for RecentProfile, against 8 for run names and output paths,
        ' so Save keeps at most 4 recent profiles.
        For i = 0 To 3 '4 to match the gui
            pitm = New property_item("RecentProfile" & i.ToString, String.Empty)
            pitm.gui_category = "Thermal Profiling"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next


        'SRS 5.1.2.2.4: handle at least 8 PrevNames for various simulated camera source folders
        MaxSimulatedCameraSourceFileNames = 8
        ' Uses the count field set just above, so changing that field changes the number of slots
        ' and the number of entries Load can return.
        For i As Integer = 0 To (MaxSimulatedCameraSourceFileNames - 1)
            pitm = New property_item("RecentSimulatedCameraSourceFile" & i.ToString, String.Empty)
            pitm.gui_category = "Optical"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        'SRS 5.1.2.2.4: handle at least 8 PrevNames for various simulated camera source folders
        MaxSimulatedCameraSourceFolderNames = 8
        For i As Integer = 0 To (MaxSimulatedCameraSourceFolderNames - 1)
            pitm = New property_item("RecentSimulatedCameraSourceFolder" & i.ToString, String.Empty)
            pitm.gui_category = "Optical"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        'SRS 5.3.3.4.3 does not specify MaxSimulatedProfilingCameraSourceFolderNames
        MaxSimulatedProfilingCameraSourceFolderNames = 8
        For i As Integer = 0 To (MaxSimulatedProfilingCameraSourceFolderNames - 1)
            pitm = New property_item("RecentSimulatedProfilingCameraSourceFileFolder" & i.ToString, String.Empty)
            pitm.gui_category = "Thermal Profiling"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        'Add pitm's for OnDemandAutosave recent test id's
        For i As Integer = 0 To 7
            ' Slots RecentOnDemandAutosaveTestId0 through RecentOnDemandAutosaveTestId7 are
            ' registered here but are not read or written elsewhere in this class.
            pitm = New Utility.property_item("RecentOnDemandAutosaveTestId" & i.ToString, String.Empty)
            pitm.gui_category = "Misc"
            pitm.gui_visible = False
            mPropertySet.add(pitm)
        Next

        ' Registers 8 slots for every member of UserMetadataProperty, for example RecentLotId0 to
        ' RecentLotId7. The names come from the enum, so renaming a member renames its slots and
        ' drops its stored history on the next load. Load renames legacy RecentProfileTestId
        ' elements to these TestId slots.
        For Each itm As String In [Enum].GetNames(GetType(Algorithms.AcquisitionInfo.UserMetadataProperty))
            For i = 0 To 7 '8 to match the gui
                pitm = New property_item("Recent" & itm & i.ToString, String.Empty)
                pitm.gui_category = "Acquisition"
                pitm.gui_visible = False
                mPropertySet.add(pitm)
            Next
        Next

        ' The default is a folder under the user's Documents folder. The setter of the matching
        ' property turns blank input into an empty string.
        pitm = New Utility.property_item("LastSaveTrackedPartsDestinationFolder", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Velmerel\Surface Measurement")
        pitm.gui_category = "Misc"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New Utility.property_item("LastSaveTrackedPartsFilenameTemplate", String.Empty)
        pitm.gui_category = "Misc"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New Utility.property_item("AlignmentGridVisible", True)
        pitm.gui_displayname = "Alignment Grid Visible"
        pitm.gui_category = "DFP"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

        pitm = New Utility.property_item("DfpCustomLiveViewImageFilename", String.Empty)
        pitm.gui_displayname = "Live View Image Filename"
        pitm.gui_category = "DFP"
        pitm.gui_visible = False
        mPropertySet.add(pitm)

    End Sub

    ''' <summary>
    ''' Adds the items that only some equipment types use. Their typed properties throw until this
    ''' has run, so call it for the active equipment before using them. Only the first call per
    ''' instance has any effect.
    ''' </summary>
    Public Sub AddEquipmentSpecificProperties(ByVal Equipment As Engine.AnalysisEngine.Equipment_t)
        ' Checked and set before any item is added, so even a call that adds nothing for its
        ' equipment blocks every later call.
        If (EquipmentSpecificPropertiesAdded = False) Then
            'Put code here to add properties that vary by equipment 
            EquipmentSpecificPropertiesAdded = True

            Dim pitm As Utility.property_item
            Select Case Equipment
                ' DicLeftRight and DicFrontBack get no DefaultRecipeFile item, so that property
                ' throws on that equipment. Every other equipment type gets it, empty by default.
                Case Engine.AnalysisEngine.Equipment_t.DicLeftRight, Engine.AnalysisEngine.Equipment_t.DicFrontBack
                    'Not used by DicLeftRight or DicFrontBack
                Case Else
                    pitm = New Utility.property_item("DefaultRecipeFile", String.Empty)
                    pitm.gui_category = "General"
                    pitm.gui_visible = False
                    mPropertySet.add(pitm)
            End Select

            ' Compares the enum name in lowercase, so any member whose name contains "dfp" in any
            ' case, such as Dfp or DfpFrontBack, gets the high bit depth item.
            If (Equipment.ToString.ToLower.Contains("dfp")) Then
                pitm = New Utility.property_item("DfpCameraHighBitDepth", True)
                pitm.gui_category = "DFP"
                pitm.gui_visible = False
                mPropertySet.add(pitm)
            End If

            Select Case Equipment
                ' DicQuadrant, DicTopBottom, DicStereo, Dfp and DfpFrontBack all get the
                ' coefficients path, projector controller, framerate and saved-intensity items.
                ' Only Dfp also gets the projector angle. DicLeftRight and DicFrontBack fall to
                ' the next Case and get Iris2 instead.
                Case Engine.AnalysisEngine.Equipment_t.DicQuadrant, Engine.AnalysisEngine.Equipment_t.DicTopBottom, Engine.AnalysisEngine.Equipment_t.DicStereo, Engine.AnalysisEngine.Equipment_t.Dfp, Engine.AnalysisEngine.Equipment_t.DfpFrontBack
                    ' The default path is placed under CommonApplicationData and keeps its {0}
                    ' placeholder unfilled.
                    AddHiddenProperty("CoefficientsPath", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DFP Surface Measurement\coefficients{0}.akx_disp", "Calibration", mPropertySet)

                    If (Equipment = Engine.AnalysisEngine.Equipment_t.Dfp) Then
                        pitm = New Utility.property_item("DfpProjectorPositionAbsoluteAngle", 8.0F)
                        pitm.gui_category = "DFP"
                        pitm.gui_visible = False
                        mPropertySet.add(pitm)
                    End If

                    pitm = New Utility.property_item("DfpProjectorPositionController", String.Empty)
                    pitm.gui_category = "DFP"
                    pitm.gui_visible = False
                    mPropertySet.add(pitm)
                    pitm = New Utility.property_item("DfpProjectorFramerate", 10)
                    pitm.gui_category = "DFP"
                    pitm.gui_visible = False
                    mPropertySet.add(pitm)

                    ' Stored as the member name "None", the text form DfpSavedIntensityImages
                    ' parses.
                    pitm = New Utility.property_item("DfpSavedIntensityImages", DfpSavedIntensityImagesValue.None.ToString)
                    pitm.gui_category = "DFP"
                    pitm.gui_visible = False
                    mPropertySet.add(pitm)

                Case Engine.AnalysisEngine.Equipment_t.DicFrontBack, Engine.AnalysisEngine.Equipment_t.DicLeftRight
                    pitm = New Utility.property_item("Iris2", 50.0F)
                    pitm.gui_category = "Optical"
                    pitm.gui_visible = False
                    mPropertySet.add(pitm)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Creates a hidden item with the given name, default and category, and adds it to the set
    ''' passed in, which need not be mPropertySet. Returns the item so the caller can adjust it
    ''' further.
    ''' </summary>
    Public Function AddHiddenProperty(ByVal name As String, ByVal deflt As Object, ByVal category As String, ByVal pset As property_set) As property_item
        Dim pitm As New Utility.property_item(name, deflt)
        pitm.gui_category = category
        pitm.gui_visible = False
        pset.add(pitm)
        Return pitm
    End Function

    ''' <summary>
    ''' Read-only pair returned by the legacy lens conversion: the path of the lens configuration
    ''' file it saved and the warnings it collected. The list is kept by reference, not copied.
    ''' </summary>
    Private Class CreatedLensConfigFileInfo
        Private mFilename As String
        Private mWarnings As List(Of String)

        Sub New(ByVal Filename As String, ByVal Warnings As List(Of String))
            Me.mFilename = Filename
            Me.mWarnings = Warnings
        End Sub

        Public ReadOnly Property Filename() As String
            Get
                Return Me.mFilename
            End Get
        End Property

        Public ReadOnly Property Warnings() As List(Of String)
            Get
                Return Me.mWarnings
            End Get
        End Property
    End Class

    'Closes [SRS_5_1_1_5_2_6.9] statement 1
    Private Function CreateLensConfigurationFromLegacyUserConfig(ByVal FileContent As String, ByVal Equipment As Engine.AnalysisEngine.Equipment_t) As CreatedLensConfigFileInfo
        ' Builds a lens controller configuration from lens elements in a legacy configuration text
        ' and saves it as a separate file. It returns the saved path with warnings, or Nothing for
        ' a single camera whose element is missing or blank. Unreadable lens data throws, and Load
        ' turns that into a load warning.
        Dim Data As String
        Dim filename As String
        Dim filenameLR As String = Nothing
        Dim filenameFB As String
        Dim CfgLeftRight As Boolean
        Dim CfgFrontBack As Boolean
        Dim LensControllers As LensController.LensControllerConfiguration
        Dim LensControllerXmlElementNames As New List(Of String)

        ' The name test is implied by the equality check. Only DicFrontBack chooses between
        ' left/right, front/back and four-camera layouts, and an element counts as present only if
        ' it exists and holds non-blank text.
        If (Equipment.ToString.ToLower.Contains("dic") = True) AndAlso (Equipment = Engine.AnalysisEngine.Equipment_t.DicFrontBack) Then
            If (HasXmlElement("DicLeftCameraLensController", FileContent) = True) AndAlso (String.IsNullOrWhiteSpace(XmlElementTextContent("DicLeftCameraLensController", FileContent)) = False) _
            AndAlso (HasXmlElement("DicRightCameraLensController", FileContent) = True) AndAlso (String.IsNullOrWhiteSpace(XmlElementTextContent("DicRightCameraLensController", FileContent)) = False) Then
                CfgLeftRight = True
            End If
            If (HasXmlElement("DicFrontCameraLensController", FileContent) = True) AndAlso (String.IsNullOrWhiteSpace(XmlElementTextContent("DicFrontCameraLensController", FileContent)) = False) _
            AndAlso (HasXmlElement("DicBackCameraLensController", FileContent) = True) AndAlso (String.IsNullOrWhiteSpace(XmlElementTextContent("DicBackCameraLensController", FileContent)) = False) Then
                CfgFrontBack = True
            End If
            ' Exactly one complete pair picks a two-camera layout. Both pairs present, or neither,
            ' falls to the four-camera layout, whose element checks below then throw if any of the
            ' four is absent or blank.
            If (CfgLeftRight = True) And (CfgFrontBack = False) Then
                LensControllerXmlElementNames.Add("DicLeftCameraLensController")
                LensControllerXmlElementNames.Add("DicRightCameraLensController")
                LensControllers = New LensController.LensControllerConfiguration(LensController.LensControllerConfiguration.DefinitionValue.TwoCamerasLeftRight)
            ElseIf (CfgLeftRight = False) And (CfgFrontBack = True) Then
                LensControllerXmlElementNames.Add("DicFrontCameraLensController")
                LensControllerXmlElementNames.Add("DicBackCameraLensController")
                LensControllers = New LensController.LensControllerConfiguration(LensController.LensControllerConfiguration.DefinitionValue.TwoCamerasFrontBack)
            Else 'Default to LeftRightFrontBack
                LensControllerXmlElementNames.Add("DicLeftCameraLensController")
                LensControllerXmlElementNames.Add("DicRightCameraLensController")
                LensControllerXmlElementNames.Add("DicFrontCameraLensController")
                LensControllerXmlElementNames.Add("DicBackCameraLensController")
                LensControllers = New LensController.LensControllerConfiguration(LensController.LensControllerConfiguration.DefinitionValue.FourCamerasLeftRightFrontBack)
            End If

        ElseIf (Equipment.ToString.ToLower.Contains("dfp")) AndAlso (Equipment = Engine.AnalysisEngine.Equipment_t.Dfp) Then
            ' Only the Dfp member reaches this branch. DfpFrontBack and every other equipment type
            ' fall to the single CameraLensController element.
            LensControllerXmlElementNames.Add("DfpCameraLensController")
            LensControllerXmlElementNames.Add("DfpProjectorLensController")
            LensControllers = New LensController.LensControllerConfiguration(LensController.LensControllerConfiguration.DefinitionValue.ProjectorAndCamera)
        Else
            LensControllerXmlElementNames.Add("CameraLensController")
            LensControllers = New LensController.LensControllerConfiguration(LensController.LensControllerConfiguration.DefinitionValue.Camera)
        End If

        ' Returns Nothing, with no file written, when no element name was chosen.
        If (LensControllerXmlElementNames.Count = 0) Then
            Return Nothing
        End If

        ' This header is logged here and again with "...done." after the files are saved, so the
        ' log marks where the conversion started and ended.
        Dim msgheader = "Converting UserConfiguration legacy LensController XML elements to separate akxLensConfiguration file..."
        Algorithms.LogFile.info("SurfaceMeasurement", msgheader)

        Dim LensControllerXmlElementName As String
        Dim LensControllerData As String
        Dim LensControllerPresetsLastState As String
        Dim presets As String
        Dim lastState As String
        Dim LensControllerParseWarnings As New List(Of String)
        Dim LensControllerXmlElementSpecifiers As New List(Of String)({"", "Presets", "LastState"})

        ' For diagnosis only: logs the text of each chosen element and of its Presets and
        ' LastState companions, or "NOT FOUND", before any parsing.
        For Each LensControllerXmlElementName In LensControllerXmlElementNames
            For Each LensControllerXmlElementSpecifier In LensControllerXmlElementSpecifiers
                LensControllerPresetsLastState = LensControllerXmlElementName & LensControllerXmlElementSpecifier
                If HasXmlElement(LensControllerPresetsLastState, FileContent) Then
                    LensControllerData = XmlElementTextContent(LensControllerPresetsLastState, FileContent)
                Else
                    LensControllerData = "NOT FOUND"
                End If
                Algorithms.LogFile.info("SurfaceMeasurement", LensControllerPresetsLastState & ": " & LensControllerData)
            Next
        Next

        ' A missing or blank element is normal for a single camera. Returning Nothing here lets
        ' Load go on without a lens file or a warning, while the multi-camera checks below throw
        ' for the same case.
        If (LensControllerXmlElementNames.Count = 1) Then
            If HasXmlElement(LensControllerXmlElementNames(0), FileContent) Then
                LensControllerData = XmlElementTextContent(LensControllerXmlElementNames(0), FileContent)
                If String.IsNullOrWhiteSpace(LensControllerData) Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If

        Dim msg As String
        msg = "Unable to parse UserConfiguration legacy Lens Controller information."

        ' The index i decides which LensControllerN slot and location each element fills, and with
        ' the element count it decides the output file name.
        For i = 0 To LensControllerXmlElementNames.Count - 1
            LensControllerXmlElementName = LensControllerXmlElementNames(i)
            If HasXmlElement(LensControllerXmlElementName, FileContent) = False Then
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " (" & LensControllerXmlElementName & ": NOT FOUND)")
                Throw New Exception(msg)
            End If
            LensControllerData = XmlElementTextContent(LensControllerXmlElementName, FileContent)
            If String.IsNullOrWhiteSpace(LensControllerData) Then
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " (" & LensControllerXmlElementName & " is empty)")
                Throw New Exception(msg)
            End If
            ' Text without an underscore cannot be split into manufacturer, serial number and
            ' description, so it is rejected before parsing.
            If LensControllerData.Contains("_") = False Then
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Unexpected " & LensControllerXmlElementName & " content: " & LensControllerData & ")")
                Throw New Exception(msg)
            End If
            Data = LensControllerData

            'Examples:
            'Birger_1070180148_BirgerVst-100FP, {1070180278}
            'Birger_1070180148_BirgerVst-100FP, {1070180148}
            'Birger_1070180148_BirgerVst-100FP "100 Zoom", {1070180278}
            'Birger_1070180148_BirgerVst-100FP "100 Zoom" 1.5, {1070180148}

            Dim LensConfigurationItems = Data.Split(","c).ToList
            ' Only one or two comma-separated parts are handled. With one part the second lens's
            ' fields stay unset, and parts after the second are ignored.
            Dim LensConfigurationItemsCount = LensConfigurationItems.Count

            Dim ManufacturerName1 As String
            Dim SerialNumber1 As String
            Dim Description1 As String

            Dim ManufacturerName2 As String
            Dim SerialNumber2 As String
            Dim Description2 As String

            Dim Description As String
            Try
                ' The manufacturer is the text before the first underscore and the serial number
                ' the text after the last. For "Maker_AAA_BBB" that gives manufacturer "Maker" and
                ' serial number "BBB", and the description below is "AAA". A failure anywhere in
                ' this block is logged and rethrown as the general parse message.
                ManufacturerName1 = LensConfigurationItems(0).Substring(0, LensConfigurationItems(0).IndexOf("_")).Trim
                SerialNumber1 = LensConfigurationItems(0).Substring(LensConfigurationItems(0).LastIndexOf("_") + 1).Trim
                ' The description is cut between the first and last underscores. With a single
                ' underscore, as in "Maker_BBB", removing from the last underscore leaves "Maker",
                ' and the second Remove changes nothing, so the description becomes "Maker".
                Description1 = LensConfigurationItems(0).Remove(LensConfigurationItems(0).LastIndexOf("_")).Trim
                Description1 = Description1.Remove(0, Description1.IndexOf("_") + 1).Trim
                ' Invalid file-name characters and every dot are removed, so a description such as
                ' "Lens 1.5" becomes "Lens 15". Descriptions are later used in file names.
                Description1 = Description1.RemoveInvalidFilenameCharacters
                Description1 = Description1.Replace(".", String.Empty)
            Catch ex As Exception
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Error parsing lens Manufacturer/SerialNumber/Description from '" & LensConfigurationItems(0) & "'")
                Throw New Exception(msg)
            End Try
            Description = Description1
            ' Only an item with exactly two comma-separated parts parses a second lens. Its
            ' description replaces the first only when its lowercased manufacturer is the one name
            ' tested below.
            If LensConfigurationItemsCount = 2 Then
                Try
                    ManufacturerName2 = LensConfigurationItems(1).Substring(0, LensConfigurationItems(1).IndexOf("_")).Trim
                    SerialNumber2 = LensConfigurationItems(1).Substring(LensConfigurationItems(1).LastIndexOf("_") + 1).Trim
                    Description2 = LensConfigurationItems(1).Remove(LensConfigurationItems(1).LastIndexOf("_")).Trim
                    Description2 = Description2.Remove(0, Description2.IndexOf("_") + 1).Trim
                    Description2 = Description2.RemoveInvalidFilenameCharacters
                    Description2 = Description2.Replace(".", String.Empty)
                Catch ex As Exception
                    Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Error parsing lens Manufacturer/SerialNumber/Description from '" & LensConfigurationItems(1) & "'")
                    Throw New Exception(msg)
                End Try
                If ManufacturerName2.ToLower = "birger" Then
                    Description = Description2
                End If
            End If

            Dim LensProperties As LensController.LensControllerProperties

            ' Maps the element's position to a controller slot and location. With four elements
            ' the order is left, right, front, back, because the element names were added in that
            ' order.
            Select Case i
                Case 0
                    LensProperties = LensControllers.LensController1
                    Select Case LensControllerXmlElementNames.Count
                        ' A single element always gets the Top location and a fixed file name and
                        ' description, whatever its own parsed description was.
                        Case 1
                            'if you get here - this is an indication that the camera is a ufi
                            LensProperties.Location = LensController.LensControllerProperties.LensLocation.Top
                            filename = "ComputarZoom12-96"
                            Description = "12-96mm Zoom"
                        ' Two elements are told apart by name: "Left" or "Front" gives the first
                        ' slot's location and a file name of Description1 plus "LR" or "FB". Any
                        ' other pair gets Top and uses the description.
                        Case 2
                            If LensControllerXmlElementName.Contains("Left") Then
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Left
                                filename = String.Concat(Description1, "LR")
                            ElseIf LensControllerXmlElementName.Contains("Front") Then
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Front
                                filename = String.Concat(Description1, "FB")
                            Else
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Top
                                filename = Description
                            End If
                        ' With four elements the left lens names the left/right file, for example
                        ' "AAALR". That name is kept in filenameLR for the extra file saved after
                        ' the loop.
                        Case Else
                            LensProperties.Location = LensController.LensControllerProperties.LensLocation.Left
                            filenameLR = String.Concat(Description1, "LR")
                            filename = filenameLR
                    End Select
                Case 1
                    LensProperties = LensControllers.LensController2
                    Select Case LensControllerXmlElementNames.Count
                        Case 2
                            If LensControllerXmlElementName.Contains("Right") Then
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Right
                            ElseIf LensControllerXmlElementName.Contains("Back") Then
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Back
                            Else
                                LensProperties.Location = LensController.LensControllerProperties.LensLocation.Bottom
                            End If
                        Case Else
                            LensProperties.Location = LensController.LensControllerProperties.LensLocation.Right
                    End Select
                ' The front lens adds its own name, so for left description "AAA" and front
                ' description "CCC" the combined file is "AAALR_CCCFB" and the front/back file is
                ' "CCCFB". The right and back lenses do not change the name.
                Case 2
                    LensProperties = LensControllers.LensController3
                    LensProperties.Location = LensController.LensControllerProperties.LensLocation.Front
                    filenameFB = String.Concat(Description1, "FB")
                    filename = String.Concat(filename, "_", filenameFB)
                Case 3
                    LensProperties = LensControllers.LensController4
                    LensProperties.Location = LensController.LensControllerProperties.LensLocation.Back
                Case Else
                    Algorithms.LogFile.info("SurfaceMeasurement", msg & " (an unexpected error has occurred.")
                    Throw New Exception(msg)
            End Select
            ' The description comes from the second lens when the second-lens rule above applied,
            ' otherwise from the first.
            LensProperties.SerialNumber1 = SerialNumber1
            LensProperties.Description = Description

            ' The lowercased first manufacturer picks one of three supported names. Any other name
            ' throws, so an unknown manufacturer makes the whole conversion fail.
            Select Case ManufacturerName1.ToLower
                Case "velmerel"
                    Dim BirgerLens As String
                    LensProperties.Manufacturer1 = LensController.LensControllerProperties.SupportedManufacturer.velmerel
                    ' A second manufacturer parsed from the second part makes this a two-lens
                    ' entry: the second lens's manufacturer and serial number are set and a lens
                    ' model must be found from the description.
                    If (String.IsNullOrWhiteSpace(ManufacturerName2) = False) Then 'Birger is in a dual-camera system that has BOTH lenses supplied by birger
                        LensProperties.Manufacturer2 = LensController.LensControllerProperties.SupportedManufacturer.Birger
                        LensProperties.SerialNumber2 = SerialNumber2
                        ' The first supported model whose name contains "100" is used for a
                        ' description containing "100". Otherwise one containing "24" or "70" is
                        ' looked for. A description with both "100" and "70" picks the "100"
                        ' model, and a description with none of these leaves no model and throws
                        ' below.
                        If LensProperties.Description.Contains("100") Then
                            BirgerLens = LensController.LensControllerProperties.SupportedBirgerLens.Where(Function(x) x.Contains("100")).FirstOrDefault
                        ElseIf (LensProperties.Description.Contains("24") OrElse LensProperties.Description.Contains("70")) Then
                            BirgerLens = LensController.LensControllerProperties.SupportedBirgerLens.Where(Function(x) x.Contains("24") OrElse x.Contains("70")).FirstOrDefault
                        Else
                            'unsupported lens model
                        End If

                        ' No match in the supported model list, or a description naming no known
                        ' model, ends the conversion with the general parse message.
                        If String.IsNullOrWhiteSpace(BirgerLens) Then
                            Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Error parsing BirgerLens from: " & LensProperties.Description)
                            Throw New Exception(msg)
                        End If
                        LensProperties.BirgerLens = BirgerLens
                    End If
                ' For this manufacturer a lens model is always needed. A second lens, if present,
                ' is recorded with the other supported manufacturer and its serial number.
                Case "birger"
                    Dim BirgerLens As String
                    LensProperties.Manufacturer1 = LensController.LensControllerProperties.SupportedManufacturer.Birger
                    If LensProperties.Description.Contains("100") Then
                        BirgerLens = LensController.LensControllerProperties.SupportedBirgerLens.Where(Function(x) x.Contains("100")).FirstOrDefault
                    ElseIf (LensProperties.Description.Contains("24") OrElse LensProperties.Description.Contains("70")) Then
                        BirgerLens = LensController.LensControllerProperties.SupportedBirgerLens.Where(Function(x) x.Contains("24") OrElse x.Contains("70")).FirstOrDefault
                    Else
                        'unsupported lens model
                    End If

                    If String.IsNullOrWhiteSpace(BirgerLens) Then
                        Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Error parsing BirgerLens from: " & LensProperties.Description)
                        Throw New Exception(msg)
                    End If
                    LensProperties.BirgerLens = BirgerLens

                    If (String.IsNullOrWhiteSpace(ManufacturerName2) = False) Then 'Birger is in a dual-camera system whose other lens is not a Birger lens
                        LensProperties.Manufacturer2 = LensController.LensControllerProperties.SupportedManufacturer.velmerel
                        LensProperties.SerialNumber2 = SerialNumber2
                    End If
                ' This manufacturer records only the manufacturer. No lens model lookup and no
                ' second lens are handled.
                Case "computar"
                    LensProperties.Manufacturer1 = LensController.LensControllerProperties.SupportedManufacturer.Computar
                Case Else
                    Algorithms.LogFile.info("SurfaceMeasurement", msg & " (Unsupported lens manufacturer: " & ManufacturerName1)
                    Throw New Exception(msg)
            End Select

            Dim presetsLongname As String
            presetsLongname = String.Concat(LensControllerXmlElementName, "Presets")
            ' Preset problems only add warnings: a missing Presets element, or text
            ' PresetListFromString rejects, is logged and collected, while a blank element is
            ' skipped silently. The "|" separator must match how the preset text was written.
            If HasXmlElement(presetsLongname, FileContent) Then
                presets = XmlElementTextContent(presetsLongname, FileContent)
                If Not String.IsNullOrWhiteSpace(presets) Then
                    Try
                        LensProperties.Presets = LensController.PresetManager.PresetListFromString(presets, "|")
                    Catch ex As Exception
                        Dim LensControllerWarning As String
                        LensControllerWarning = "(Unable to parse " & LensProperties.Location.ToString & " Presets from '" & presets & "'"
                        Algorithms.LogFile.info("SurfaceMeasurement", msg & " " & LensControllerWarning)
                        LensControllerParseWarnings.Add(LensControllerWarning)
                    End Try
                End If
            Else
                Dim LensControllerWarning As String
                LensControllerWarning = "(Unable to parse " & LensProperties.Location.ToString & " Presets (XML node <" & presetsLongname & "> does not exist)."
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " " & LensControllerWarning)
                LensControllerParseWarnings.Add(LensControllerWarning)
            End If

            Dim lastStateLongname As String
            lastStateLongname = String.Concat(LensControllerXmlElementName, "LastState")
            ' The LastState element follows the same rules as Presets: missing or unparsable text
            ' adds a warning, and blank text is skipped.
            If HasXmlElement(lastStateLongname, FileContent) Then
                lastState = XmlElementTextContent(lastStateLongname, FileContent)
                If Not String.IsNullOrWhiteSpace(lastState) Then
                    Try
                        LensProperties.LastState = New LensController.PresetManager.Preset(lastState)
                    Catch ex As Exception
                        Dim LensControllerWarning As String
                        LensControllerWarning = "(Unable to parse " & LensProperties.Location.ToString & " LastState from '" & lastState & "'"
                        Algorithms.LogFile.info("SurfaceMeasurement", msg & " " & LensControllerWarning)
                        LensControllerParseWarnings.Add(LensControllerWarning)
                    End Try
                End If
            Else
                Dim LensControllerWarning As String
                LensControllerWarning = "(Unable to parse " & LensProperties.Location.ToString & " LastState (XML node <" & lastStateLongname & "> does not exist)."
                Algorithms.LogFile.info("SurfaceMeasurement", msg & " " & LensControllerWarning)
                LensControllerParseWarnings.Add(LensControllerWarning)
            End If


        Next

        ' Only Dfp and DicFrontBack get their own subfolders. Every other equipment type saves
        ' into the general Surface Measurement folder under CommonApplicationData.
        Dim FileFolder As String
        If (Equipment = Engine.AnalysisEngine.Equipment_t.Dfp) Then
            FileFolder = "DFP Surface Measurement"
        ElseIf (Equipment = Engine.AnalysisEngine.Equipment_t.DicFrontBack) Then
            FileFolder = "DIC Surface Measurement"
        Else
            FileFolder = "Surface Measurement"
        End If
        ' Built from the file name chosen in the loop, for example
        ' "AAALR_CCCFB.akxLensConfiguration" for four DicFrontBack cameras, inside the
        ' application's folder under CommonApplicationData.
        Dim FilenamePath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\" & FileFolder & "\" & filename & ".akxLensConfiguration"
        LensControllers.Save(FilenamePath)
        ' A four-camera DicFrontBack configuration is also saved as two two-camera files. Each
        ' copy removes one pair: the left/right file drops front and back, and the front/back file
        ' drops left and right. FilenamePath ends as the front/back path, so that is the file name
        ' returned and later assigned by Load.
        If (Equipment = Engine.AnalysisEngine.Equipment_t.DicFrontBack) AndAlso (LensControllers.Definition = LensController.LensControllerConfiguration.DefinitionValue.FourCamerasLeftRightFrontBack) Then
            Dim lcc = New LensController.LensControllerConfiguration(LensControllers)
            lcc.RemoveFrontBack()
            FilenamePath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DIC Surface Measurement\" & filenameLR & ".akxLensConfiguration"
            lcc.Save(FilenamePath)
            lcc = New LensController.LensControllerConfiguration(LensControllers)
            lcc.RemoveLeftRight()
            FilenamePath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Velmerel\DIC Surface Measurement\" & filenameFB & ".akxLensConfiguration"
            lcc.Save(FilenamePath)
        End If
        Algorithms.LogFile.info("SurfaceMeasurement", msgheader & "...done.")
        Algorithms.LogFile.info("SurfaceMeasurement", "Created '" & FilenamePath & "'")

        ' Warnings travel back to Load, which adds them to its own warning list after assigning
        ' the new file name.
        Return New CreatedLensConfigFileInfo(FilenamePath, LensControllerParseWarnings)


    End Function

    ''' <summary>
    ''' Creates the instance on first call and returns the same object afterwards, so every caller
    ''' shares one set of settings.
    ''' </summary>
    Public Shared Function Singleton() As UserConfiguration
        If (mSingleton Is Nothing) Then
            mSingleton = New UserConfiguration()
        End If
        Return mSingleton
    End Function 'Singleton

    ''' <summary>
    ''' Reads the whole file as text and renames legacy element names and values. When the file has
    ''' no LensControllerConfigurationFile element, it converts legacy lens elements into a separate
    ''' file. It then parses the set, checks LoweringDistance and rebuilds the in-memory lists.
    ''' Returns warnings for the caller to show; an empty list means none.
    ''' </summary>
    Public Function Load(ByVal Filename As String, ByVal Equipment As Engine.AnalysisEngine.Equipment_t) As List(Of String)
        ' A missing file throws FileNotFoundException before any state changes, so the previous
        ' settings and mPreviousFile stay as they were.
        If IO.File.Exists(Filename) = False Then
            Throw New IO.FileNotFoundException("The file " & Filename & " does not exist.")
        End If
        Dim LoadWarnings As New List(Of String)
        ' Reads everything into one string because the renames and the lens conversion below work
        ' on raw text before any XML parsing.
        Dim IOstream As New IO.StreamReader(Filename)
        Dim Data = IOstream.ReadToEnd
        IOstream.Close()
        'the following are required due to change from 20-19900 to 20-20204
        Data = Data.Replace("<RecentPrefixName", "<RecentProfileRunName").Replace("</RecentPrefixName", "</RecentProfileRunName")
        ' Plain text replacements map older element names and values to the current ones before
        ' parsing. For example, <RecentPrefixName0> becomes <RecentProfileRunName0>, and the value
        ' BeforePrefixName becomes Beginning.
        Data = Data.Replace(">BeforePrefixName<", ">Beginning<").Replace(">AtEndOfFilename<", ">End<")
        Data = Data.Replace("<IncludeTrackedPartName>", "<RoiFilenamePosition>").Replace("</IncludeTrackedPartName>", "</RoiFilenamePosition>").Replace(">ByTrackedRegionID<", ">ByRoiName<")
        Dim LensControllerConfigurationInfo As CreatedLensConfigFileInfo = Nothing
        ' Renames RecentProfileTestId0 through RecentProfileTestId7 to the RecentTestId slots
        ' registered for the TestId metadata id, so their history loads into the recent test id
        ' list.
        For i = 0 To 7
            Data = Data.Replace("<RecentProfileTestId" & i.ToString & ">", "<RecentTestId" & i.ToString & ">")
            Data = Data.Replace("</RecentProfileTestId" & i.ToString & ">", "</RecentTestId" & i.ToString & ">")
        Next
        ' Only a file without this element gets the legacy conversion, so after the first
        ' conversion is saved, later loads skip it.
        If (HasXmlElement("LensControllerConfigurationFile", Data) = False) Then
            Try
                LensControllerConfigurationInfo = CreateLensConfigurationFromLegacyUserConfig(Data, Equipment)
            Catch ex As Exception
                ' A failed conversion does not stop the load; it becomes a warning that the lens
                ' setup needs manual adjustment. The plural wording is used for DicFrontBack and
                ' Dfp, which have more than one lens.
                If ((Equipment.ToString.ToLower.Contains("dic")) AndAlso (Equipment = Engine.AnalysisEngine.Equipment_t.DicFrontBack)) Or ((Equipment.ToString.ToLower.Contains("dfp")) AndAlso (Equipment = Engine.AnalysisEngine.Equipment_t.Dfp)) Then
                    LoadWarnings.Add("Use of the lens controllers on the " & Equipment.ToString & " equipment requires manual adjustment of the UserConfiguration file.")
                Else
                    LoadWarnings.Add("Use of the lens controller on the " & Equipment.ToString & " equipment requires manual adjustment of the UserConfiguration file.")
                End If
            End Try
        End If

        ' Parses the edited text into mPropertySet under the name given in the constructor.
        ' Equipment-specific items must already have been added for their stored values to have a
        ' matching item.
        property_set.from_xml_str(mPropertySet, Data, "UserConfiguration")
        ' Set after parsing, so the converted file's name, without its folder, is the value left
        ' in the set and is saved on the next Save.
        If (LensControllerConfigurationInfo IsNot Nothing) AndAlso (String.IsNullOrWhiteSpace(LensControllerConfigurationInfo.Filename) = False) Then
            Dim ConfigFileName = IO.Path.GetFileName(LensControllerConfigurationInfo.Filename)
            Algorithms.LogFile.info("SurfaceMeasurement", "<LensControllerConfigurationFile> assigned to '" & ConfigFileName & "'")
            LensControllerConfigurationFile = ConfigFileName
            If (LensControllerConfigurationInfo.Warnings IsNot Nothing) Then
                For Each wng In LensControllerConfigurationInfo.Warnings
                    LoadWarnings.Add(wng)
                Next
            End If
        End If
        'Double check that no values got parsed into crummy values
        If (CInt(Me.LoweringDistance.val) < 1) Then
            ' Reached when the loaded distance converts below 1 with CInt, which rounds halves to
            ' even: 0.4 and 0.5 both round to 0 and are replaced with 100 mils, while 0.6 rounds
            ' to 1 and is kept.
            LoadWarnings.Add("Invalid LoweringDistance: " & Me.LoweringDistance.ToString & vbLf & "Parameter has been set to the default value: 100 mils")
            Me.LoweringDistance = New Utility.Single_w_length(100.0F, Utility.units.length.mil)
        End If

        'Closes [SRS_5_3_3_6.1]
        'The path for the configuration file is remembered so that it can be used for the save functions.
        mPreviousFile = Filename

        Dim Name As String
        Name = "ProfileTableHiddenColumns"
        ' Cleared first so a reload does not add to the old list. Empty text leaves the list
        ' empty. The parts are not trimmed, so "A, B" gives "A" and " B".
        mProfileTableHiddenColumns.Clear()
        If (mPropertySet.exists(Name) = True) Then
            Dim pitm = mPropertySet.Item(Name)
            If Not String.IsNullOrWhiteSpace(pitm.val) Then
                Dim Categories = pitm.val.Split(","c)
                If (Categories.Length > 0) Then
                    For i = 0 To Categories.Length - 1
                        mProfileTableHiddenColumns.Add(Categories(i))
                    Next
                End If
            End If
        End If

        Name = "ActiveThermocouple"
        ' Only entries that pass IsNumeric are kept, so the list always holds integers. A missing
        ' item leaves the list empty after the Clear.
        mActiveThermocouple.Clear()
        If (mPropertySet.exists(Name)) Then
            Dim pitm = mPropertySet.Item(Name)
            Dim Categories = pitm.val.Split(","c)
            If (Categories.Length > 0) Then
                For i = 0 To Categories.Length - 1
                    If Categories(i).IsNumeric() Then
                        mActiveThermocouple.Add(CInt(Categories(i)))
                    End If
                Next
            End If
        End If


        ' Each recent list is rebuilt the same way: walk the slots from index 0 until a name is
        ' missing, skipping empty values. Slots "a", "", "b" give the list a, b, so gaps close up
        ' and the count can be less than the number of slots.
        Dim itr As Integer = 0
        mRecentProfile.Clear()
        Name = "RecentProfile" & itr.ToString
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentProfile.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentProfile" & itr.ToString
        End While

        itr = 0
        Name = "RecentProfileRunName" & itr.ToString
        mRecentProfileRunName.Clear()
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentProfileRunName.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentProfileRunName" & itr.ToString
        End While

        itr = 0
        Name = "RecentProfileOutputPath" & itr.ToString
        mRecentProfileOutputPath.Clear()
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentProfileOutputPath.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentProfileOutputPath" & itr.ToString
        End While

        'For SCV: Closes [SRS_5_1_2_2_5] statement #4 "The UserConfiguration file shall maintain a list of the 8 most recent simulation camera source files."
        itr = 0
        Name = "RecentSimulatedCameraSourceFile" & itr.ToString
        mRecentSimulatedCameraSourceFile.Clear()
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentSimulatedCameraSourceFile.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentSimulatedCameraSourceFile" & itr.ToString
        End While

        itr = 0
        Name = "RecentSimulatedCameraSourceFolder" & itr.ToString
        mRecentSimulatedCameraSourceFolder.Clear()
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentSimulatedCameraSourceFolder.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentSimulatedCameraSourceFolder" & itr.ToString
        End While

        itr = 0
        Name = "RecentSimulatedProfilingCameraSourceFileFolder" & itr.ToString
        mRecentSimulatedProfilingCameraSourceFileFolder.Clear()
        While (mPropertySet.exists(Name))
            Dim pitm = mPropertySet.Item(Name)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                mRecentSimulatedProfilingCameraSourceFileFolder.Add(pitm.val)
            End If
            itr += 1
            Name = "RecentSimulatedProfilingCameraSourceFileFolder" & itr.ToString
        End While

        ' Rebuilds each metadata id's recent list from its numbered slots, with the same
        ' stop-at-missing, skip-empty rule as the lists above.
        Me.RecentIdPropertiesToList(Algorithms.AcquisitionInfo.UserMetadataProperty.LotId)
        Me.RecentIdPropertiesToList(Algorithms.AcquisitionInfo.UserMetadataProperty.OperatorId)
        Me.RecentIdPropertiesToList(Algorithms.AcquisitionInfo.UserMetadataProperty.ProductId)
        Me.RecentIdPropertiesToList(Algorithms.AcquisitionInfo.UserMetadataProperty.SerialNumberId)
        Me.RecentIdPropertiesToList(Algorithms.AcquisitionInfo.UserMetadataProperty.TestId)

        itr = 0

        Name = "RecentOnDemandAutosaveTestId" & itr.ToString

        ' Holds only the lens conversion and LoweringDistance warnings. Other parse problems are
        ' not reported here.
        Return LoadWarnings
    End Function

    ''' <summary>
    ''' Returns the member list that holds the recent values of the given id
    ''' </summary>
    Public Function RecentIdList(ByVal Id As Algorithms.AcquisitionInfo.UserMetadataProperty) As List(Of String)
        ' Returns the member list itself, not a copy, so AddRecentId and the load and save helpers
        ' change the stored history through it. Any id without a Case here throws.
        Select Case Id
            Case Algorithms.AcquisitionInfo.UserMetadataProperty.LotId : Return mRecentLotId
            Case Algorithms.AcquisitionInfo.UserMetadataProperty.OperatorId : Return mRecentOperatorId
            Case Algorithms.AcquisitionInfo.UserMetadataProperty.ProductId : Return mRecentProductId
            Case Algorithms.AcquisitionInfo.UserMetadataProperty.SerialNumberId : Return mRecentSerialNumberId
            Case Algorithms.AcquisitionInfo.UserMetadataProperty.TestId : Return mRecentTestId
            Case Else
                Throw New Exception("An unexpected error has occurred.")

        End Select
    End Function

    ''' <summary>
    ''' For id properties of mPropertySet that have PrevNames - fill the correspondign id member list
    ''' </summary>
    Private Sub RecentIdPropertiesToList(ByVal Id As Algorithms.AcquisitionInfo.UserMetadataProperty)
        ' The counter starts at 0 as the default for Integer, so the first name tried is, for
        ' example, RecentLotId0. Clearing first keeps a reload from adding to old entries.
        Dim members As List(Of String)
        members = RecentIdList(Id)
        Dim ConfigurationPName As String
        Dim itr As Integer
        ConfigurationPName = "Recent" & Id.ToString & itr.ToString
        members.Clear()
        While (mPropertySet.exists(ConfigurationPName))
            Dim pitm = mPropertySet.Item(ConfigurationPName)
            If Not (String.IsNullOrEmpty(pitm.val)) Then
                members.Add(pitm.val)
            End If
            itr += 1
            ConfigurationPName = "Recent" & Id.ToString & itr.ToString
        End While
    End Sub

    Private Sub RecentIdListToProperties(ByVal Id As Algorithms.AcquisitionInfo.UserMetadataProperty)
        Dim list = RecentIdList(Id)
        Dim PropertyName As String
        ' Copies each entry to the slot with the same index, for example entry 2 to RecentLotId2.
        ' Entries whose slot does not exist, past index 7, are skipped.
        For i As Integer = 0 To list.Count - 1
            PropertyName = "Recent" & Id.ToString & i.ToString
            If (mPropertySet.exists(PropertyName) = True) Then
                mPropertySet.Item(PropertyName).set(list.Item(i))
            End If
        Next
    End Sub

    Public Sub Save()
        ' Requires an earlier Load or Save(Filename) to have stored a path; otherwise it throws
        ' before writing anything.
        If (String.IsNullOrEmpty(mPreviousFile) = True) Then
            Throw New Exception("There is no previously loaded or saved User Configuration File filename in memory.")
        End If
        Save(mPreviousFile)
    End Sub

    ''' <summary>
    ''' Only mPropertySet is written, so the in-memory lists are copied into their property items
    ''' first. Members kept outside mPropertySet are not saved, for example CurrentGrating,
    ''' ImageFilesToSave, RtaSettings, Metadata and the OnDemandAutosave values.
    ''' </summary>
    Public Sub Save(ByVal Filename As String)
        ' Joins the hidden column names with commas to match the split in Load. An empty list
        ' writes an empty string rather than leaving old text behind.
        If (mProfileTableHiddenColumns.Count > 0) Then
            mPropertySet.Item("ProfileTableHiddenColumns").set(String.Join(",", mProfileTableHiddenColumns))
        Else
            mPropertySet.Item("ProfileTableHiddenColumns").set(String.Empty)
        End If

        Dim Name As String
        Dim Value As String
        ' Builds "0,2,5," from 0, 2 and 5 and then cuts the last comma, giving "0,2,5". An empty
        ' list stores an empty string, which Load reads back as no thermocouples.
        If (mActiveThermocouple.Count > 0) Then
            For I = 0 To mActiveThermocouple.Count - 1
                Value = Value + mActiveThermocouple(I).ToString + ","
            Next
            Value = Value.Substring(0, Value.Length - 1)
            mPropertySet.Item("ActiveThermocouple").set(Value)
        Else
            mPropertySet.Item("ActiveThermocouple").set(String.Empty)
        End If

        ' Goes through all 4 RecentProfile slots, not just the list's count, so slots past the
        ' list's end are set to empty and Load will not bring them back.
        For i = 0 To 3

            Name = "RecentProfile" & i.ToString
            If (mPropertySet.exists(Name)) Then
                If (mRecentProfile.Count > i) Then
                    mPropertySet.Item(Name).set(mRecentProfile.Item(i))
                Else
                    mPropertySet.Item(Name).set(String.Empty)
                End If
            End If

        Next

        Dim ii As Integer
        ' The run name, output path and simulated source lists below write only their first Count
        ' entries, each to the slot with the same index when that slot exists.
        ii = mRecentProfileRunName.Count - 1
        For i = 0 To ii
            Name = "RecentProfileRunName" & i.ToString
            If (mPropertySet.exists(Name)) Then
                mPropertySet.Item(Name).set(mRecentProfileRunName.Item(i))
            End If
        Next

        For i = 0 To mRecentProfileOutputPath.Count - 1
            Name = "RecentProfileOutputPath" & i.ToString
            If (mPropertySet.exists(Name)) Then
                mPropertySet.Item(Name).set(mRecentProfileOutputPath.Item(i))
            End If
        Next

        For i = 0 To mRecentSimulatedCameraSourceFile.Count - 1
            Name = "RecentSimulatedCameraSourceFile" & i.ToString
            If (mPropertySet.exists(Name)) Then
                mPropertySet.Item(Name).set(mRecentSimulatedCameraSourceFile.Item(i))
            End If
        Next

        For i = 0 To mRecentSimulatedCameraSourceFolder.Count - 1
            Name = "RecentSimulatedCameraSourceFolder" & i.ToString
            If (mPropertySet.exists(Name)) Then
                mPropertySet.Item(Name).set(mRecentSimulatedCameraSourceFolder.Item(i))
            End If
        Next

        For i = 0 To mRecentSimulatedProfilingCameraSourceFileFolder.Count - 1
            Name = "RecentSimulatedProfilingCameraSourceFileFolder" & i.ToString
            If (mPropertySet.exists(Name)) Then
                mPropertySet.Item(Name).set(mRecentSimulatedProfilingCameraSourceFileFolder.Item(i))
            End If
        Next

        ' Writes each metadata id's recent list into its numbered slots, matching
        ' RecentIdPropertiesToList in Load.
        Me.RecentIdListToProperties(Algorithms.AcquisitionInfo.UserMetadataProperty.LotId)
        Me.RecentIdListToProperties(Algorithms.AcquisitionInfo.UserMetadataProperty.OperatorId)
        Me.RecentIdListToProperties(Algorithms.AcquisitionInfo.UserMetadataProperty.ProductId)
        Me.RecentIdListToProperties(Algorithms.AcquisitionInfo.UserMetadataProperty.SerialNumberId)
        Me.RecentIdListToProperties(Algorithms.AcquisitionInfo.UserMetadataProperty.TestId)

        ' to_xml_file takes a list of sets, so the single set is wrapped in a one-item list.
        Dim temp As New List(Of property_set) From {mPropertySet}

        property_set.to_xml_file(temp, Filename)
        ' Updated only after the write returns, so a failed write leaves the earlier path in place
        ' for the parameterless Save.
        mPreviousFile = Filename
    End Sub 'Save

End Class
