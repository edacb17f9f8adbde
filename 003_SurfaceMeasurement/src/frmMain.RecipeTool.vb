' Applies recipe-tool events on the main form to the instrument and to the shared configuration:
' it switches between manual and RTA acquisition, starts new recipes, loads recipes from file, and
' pushes each loaded or edited recipe out to cameras, motion, lens, metadata, autosave and ISM
' settings. mRecipeTool_RecipeLoading runs first and can veto a load by setting e.Cancel.
' mRecipeTool_RecipeEditorDialogClosed sets camera regions, units and part tracking, then hands
' off to mRecipeTool_RecipeLoaded, so an edited recipe and a loaded one end on the same path. The
' state involved lives in the singletons Globals, UserConfiguration, RecipeProcessor and
' DriverMgr, not in this form.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports Velmerel.StudioControls
Imports Velmerel.StudioControls.frmMultiROIDIsplay.SaveAllDialog
Imports Velmerel.StudioControls.MeasurementPanel
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.AtalasoftSupport.RecipeTool
Imports VelmeRel.Engine
Imports VelmeRel.Graphing
Imports VelmeRel.LensController
Imports VelmeRel.LensController.VB
Imports VelmeRel.Modbus
Imports VelmeRel.MotionSystems
Imports VelmeRel.MotionSystems.Mimelia
Imports VelmeRel.PartTracking
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.Timing
Imports VelmeRel.Utility
Imports VelmeRel.Utility.Misc
Imports QuaviNorCS

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Recipe Tool Support"

    ''' <summary>
    ''' Toggle between using manual acquisition or using a RTA mode
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub tsmiRTAmode_Click(sender As Object, e As EventArgs)
        ' The check mark is flipped before it is read, so the branch follows the new state.
        ' Entering RTA clears the on-demand acquisition index and the gauge summary so counting
        ' starts afresh, while leaving RTA only hides the summary window without resetting it.
        tsmiRTAmode.Checked = Not tsmiRTAmode.Checked
        If tsmiRTAmode.Checked Then
            mRecipeTool.Mode = ModeValue.RTA
            tsmiGaugeResultSummary.Enabled = True
            tsmiGaugeResultSummary.Visible = True
            RecipeProcessor.singleton.ResetOnDemandAcqIndex()
            Me.myGaugeResultSummaryWindow.Reset()
        Else
            mRecipeTool.Mode = ModeValue.Manual
            tsmiGaugeResultSummary.Enabled = False
            tsmiGaugeResultSummary.Visible = False
            Me.myGaugeResultSummaryWindow.Hide()
        End If
    End Sub

    Private Sub tsmiNewRecipe_Click(sender As Object, e As EventArgs)
        ' Load the default recipe. This clears all file settings,
        ' resets all region layers, and sets all the region detections to off.
        mRecipeTool.LoadRecipe(DefaultRecipe, True)
    End Sub

    Private Sub tsmiLoadRecipe_Click(sender As Object, e As EventArgs)
        ' Show an open file dialog for selecting and loading a recipe.
        Try
            ' With no arguments LoadRecipe shows the file dialog itself. Only
            ' UnsupportedRecipeException is caught and turned into a message box, so any other
            ' exception propagates out of this handler.
            mRecipeTool.LoadRecipe()
        Catch ex As RecipeTool.UnsupportedRecipeException
            MessageBox.Show("The selected akx_recipe file is configured for Surface Analysis batch processing and is not currently supported.", _
                            "Load Recipe Error", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    '''  Things to do when a recipe editing is completed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="Recipe">recipe</param>
    ''' <remarks>msut be public for use by the recipe tool tool bar</remarks>
    Public Sub mRecipeTool_RecipeEditorDialogClosed(sender As Object, Recipe As akx_recipe)
        ' Set the region of interest of the camera.
        DriverMgr.singleton.drv_camera.RegionOfInterest = mRecipeTool.Regions

        ' Enum.Parse here is case-sensitive and throws when nothing matches, so the lowercased
        ' plural name has to equal an ApplicationZunits member name exactly. When DataUnit is
        ' Nothing, the previous SurfaceUnits value is kept.
        If mRecipeTool.Recipe.DataUnit IsNot Nothing Then
            ' The unit's plural name is lower-cased and parsed as an ApplicationZunits name.
            UserConfiguration.singleton.SurfaceUnits = CType(System.Enum.Parse(GetType(ApplicationZunits), DirectCast(mRecipeTool.Recipe.DataUnit, VelmeRel.Utility.units.unit).plural_name.ToString().ToLower()), ApplicationZunits)
        End If

        ' Load the akx_track settings into the part tracking form.
        If Not (Recipe.akx_track Is Nothing) AndAlso Not (Globals.singleton.PartTrackingForm Is Nothing) Then
            ' Part tracking settings are replaced only when the recipe carries akx_track data and
            ' the part tracking form exists; otherwise the form keeps whatever it already held.
            Globals.singleton.PartTrackingForm.LoadSettingsFromByte(Recipe.akx_track)
        End If
        ' Editing a recipe restarts the on-demand acquisition index and the gauge summary, just as
        ' switching into RTA mode does.
        RecipeProcessor.singleton.ResetOnDemandAcqIndex()
        Me.myGaugeResultSummaryWindow.Reset()

        If Globals.singleton.MotionControl IsNot Nothing Then
            ' mRecipeTool_RecipeLoaded makes this same assignment again, so both paths leave
            ' MotionSystemMeasurementPosition in the motion control even when it is Nothing.
            Globals.singleton.MotionControl.MeasurementPosition = Recipe.MotionSystemMeasurementPosition
        End If

        ' Passing the edited recipe to the load handler applies the scanning camera, lens,
        ' metadata, autosave and ISM settings exactly as a file load would.
        mRecipeTool_RecipeLoaded(sender, Recipe)
    End Sub

    ''' <summary>
    ''' Layout changes and selection changes both set the lens focus value to -1. Only layout
    ''' changes also push the regions to the scanning camera, and only after that camera has been
    ''' initialized.
    ''' </summary>
    Private Sub mRecipeTool_RegionLayoutChanged(sender As Object, SelectedAnnotations As Atalasoft.Annotate.UI.AnnotationUI())
        If Globals.singleton.CameraLensControl IsNot Nothing Then
            Globals.singleton.CameraLensControl.FocusValue = -1
        End If
        If Globals.singleton.ScanningCamera.Initialized Then
            Globals.singleton.ScanningCamera.Regions = mRecipeTool.Regions
        End If
    End Sub

    Private Sub mRecipeTool_RegionSelectionChanged(sender As Object, SelectedAnnotations As Atalasoft.Annotate.UI.AnnotationUI())
        If Globals.singleton.CameraLensControl IsNot Nothing Then
            Globals.singleton.CameraLensControl.FocusValue = -1
        End If
    End Sub

    Private Sub mRecipeTool_RecipeLoading(Sender As Object, Recipe As akx_recipe, e As System.ComponentModel.CancelEventArgs)
        ' A recipe that carries a measurement position needs a homed stage. Recipes without a
        ' position load whatever the homing state.
        If Recipe.MotionSystemMeasurementPosition IsNot Nothing AndAlso Not DriverMgr.singleton.drv_part_motion().homed() Then
            Dim ErrorMessage As String = ("The selected recipe requires the motion system to be homed.")
            Dim RecipeFilename As String = Recipe.SourceFilename
            ' The file name appears in the message only when the recipe has a non-blank source
            ' path; a recipe built in memory gets the generic text.
            If Not String.IsNullOrWhiteSpace(RecipeFilename) Then
                ErrorMessage = "The selected recipe '" + Path.GetFileName(RecipeFilename) + "' requires the motion system to be homed."
            End If
            MessageBox.Show(ErrorMessage,
                                "Load Recipe Error",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            ' Setting Cancel tells the recipe tool to abandon the load, so none of the
            ' RecipeLoaded steps run for this recipe.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    '''  Things to do when a recipe loading is completed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="Recipe">recipe</param>
    Public Sub mRecipeTool_RecipeLoaded(sender As Object, Recipe As akx_recipe)
        ' If a recipe has been loaded, set the measurement position in the MotionControl.
        If Globals.singleton.MotionControl IsNot Nothing Then
            Globals.singleton.MotionControl.MeasurementPosition = Recipe.MotionSystemMeasurementPosition
        End If

        ' If Scanning Camera is initialized, set the regions
        If Globals.singleton.ScanningCamera.Initialized Then
            ' Regions are cleared first, so a partition entry that fails to parse leaves the
            ' camera with no regions rather than those of the previous recipe.
            Globals.singleton.ScanningCamera.Regions = Nothing
            If Recipe.AKMFile.exists("CodeScanRegions.akx_partition") Then
                Dim Regions As NormalizedRectangleWithShapeList = Nothing
                Try
                    ' Any parse exception is swallowed. Regions then stays Nothing and the cleared
                    ' state above stands.
                    Regions = VelmeRel.Algorithms.NormalizedRectangleWithShapeList.FromXmlString(Recipe.AKMFile.extract_data_as_string("CodeScanRegions.akx_partition"))
                Catch ex As Exception

                End Try
                If Regions IsNot Nothing Then
                    Globals.singleton.ScanningCamera.Regions = Regions
                End If
            Else
                ' Without a dedicated partition entry, the scanning camera reuses the recipe
                ' tool's own regions.
                Globals.singleton.ScanningCamera.Regions = mRecipeTool.Regions
            End If

            If Recipe.AKMFile.exists("CodeScanSettings.akx_scan") Then
                Dim scanSettings As PartTracker.DatamatrixCodeReaderSettings
                Try
                    ' A failed parse is ignored, and the camera keeps the scan settings it already
                    ' had.
                    scanSettings = PartTracker.DatamatrixCodeReaderSettings.FromXmlString(Recipe.AKMFile.extract_data_as_string("CodeScanSettings.akx_scan"))
                Catch ex As Exception
                End Try
                If scanSettings IsNot Nothing Then
                    Globals.singleton.ScanningCamera.ScanSettings = scanSettings
                End If
            End If

            ' Get the scanning camera exposure time from recipe.  Indirectly lets
            ' recipe turn on/off white light source when reading the code.
            If Recipe.AdditionalParameters IsNot Nothing AndAlso
                Recipe.AdditionalParameters.ContainsKey("ScanningCamera") AndAlso
                Recipe.AdditionalParameters("ScanningCamera").ContainsKey("CameraExposureTime") Then
                Dim exposure As Integer
                ' Only whole numbers strictly between 0 and 50000 are applied. For example "49999"
                ' is used, while "50000", "0" or "abc" leave the camera exposure unchanged.
                If Integer.TryParse(Recipe.AdditionalParameters("ScanningCamera")("CameraExposureTime"), exposure) AndAlso
                    ((exposure < 50000) And (exposure > 0)) Then
                    Globals.singleton.ScanningCamera.CameraExposureTime = exposure
                End If
            End If
        End If

        ' From here on the settings are read from mRecipeTool.Recipe rather than from the Recipe
        ' argument. Without AdditionalParameters nothing below runs, so lens, metadata, autosave
        ' and ISM settings all keep their previous values.
        Dim AdditionalParams As ParameterDictionary = mRecipeTool.Recipe.AdditionalParameters
        If AdditionalParams IsNot Nothing Then

            ' Configure lens controller
            If Globals.singleton.CameraLensControl IsNot Nothing Then
                ' only apply LensController settings if this is not an LensControl object derived from its base class.
                If Not Globals.singleton.CameraLensControl.GetType() Is GetType(LensControl) Then
                    Try
                        ConfigureLensController(AdditionalParams, Globals.singleton.CameraLensControl)
                    Catch ex As Exception
                        ' Ignore invalid lens controller settings.
                    End Try
                End If
            End If

            ' If the recipe contains metadata associated settings, update the
            ' metadata settings defined in UserConfiguration and the GUI settings
            If AdditionalParams.ContainsKey("Metadata") Then
                Dim MetadataSettings As Dictionary(Of String, String) = AdditionalParams("Metadata")
                ' Each metadata key is optional, and a key that is absent leaves the earlier
                ' UserConfiguration value untouched.
                If MetadataSettings.ContainsKey("LotId") Then _
                    UserConfiguration.singleton().Metadata.LotId = MetadataSettings("LotId")
                If MetadataSettings.ContainsKey("LotIdRequired") Then _
                    UserConfiguration.singleton().Metadata.LotIdRequired = MetadataSettings("LotIdRequired")
                If MetadataSettings.ContainsKey("OperatorId") Then _
                    UserConfiguration.singleton().Metadata.OperatorId = MetadataSettings("OperatorId")
                If MetadataSettings.ContainsKey("OperatorIdRequired") Then _
                    UserConfiguration.singleton().Metadata.OperatorIdRequired = MetadataSettings("OperatorIdRequired")
                If MetadataSettings.ContainsKey("ProductId") Then _
                    UserConfiguration.singleton().Metadata.ProductId = MetadataSettings("ProductId")
                If MetadataSettings.ContainsKey("ProductIdRequired") Then _
                    UserConfiguration.singleton().Metadata.ProductIdRequired = MetadataSettings("ProductIdRequired")
                ' SerialNumberId and TestId both write TestId. When both are present, TestId is
                ' applied second and its value is the one kept; the same holds for the two
                ' Required flags.
                If MetadataSettings.ContainsKey("SerialNumberId") Then _
                    UserConfiguration.singleton().Metadata.TestId = MetadataSettings("SerialNumberId")
                If MetadataSettings.ContainsKey("SerialNumberIdRequired") Then _
                    UserConfiguration.singleton().Metadata.TestIdRequired = MetadataSettings("SerialNumberIdRequired")
                If MetadataSettings.ContainsKey("TestId") Then _
                    UserConfiguration.singleton().Metadata.TestId = MetadataSettings("TestId")
                If MetadataSettings.ContainsKey("TestIdRequired") Then _
                    UserConfiguration.singleton().Metadata.TestIdRequired = MetadataSettings("TestIdRequired")
                ' The merged metadata is copied into the metadata form so its controls show the
                ' recipe's values.
                Me.mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.singleton().Metadata
            End If

            ' If the recipe contains Autosave associated settings, update the
            ' RTA active settings defined in UserConfiguration and the UI GUI settings
            If AdditionalParams.ContainsKey("Autosave") Then
                ' The mere presence of an Autosave section turns on-demand autosave on, even if
                ' none of its entries parse.
                UserConfiguration.singleton().OnDemandAutosaveEnabled = True
                Dim AutosaveSettings As Dictionary(Of String, String) = AdditionalParams("Autosave")
                Dim AutosaveFiletype As DataFileSelector.DataFileValue
                ' The enum name is matched without regard to case, so "csv" and "CSV" would select
                ' the same member if one of that name exists.
                If AutosaveSettings.ContainsKey("FileType") AndAlso [Enum].TryParse(AutosaveSettings("FileType"), True, AutosaveFiletype) Then
                    UserConfiguration.singleton().OnDemandAutosaveFiletype = AutosaveFiletype
                Else
                    ' Without a FileType that parses, the file type is cleared, not kept. The
                    ' name is matched without regard to case.
                    UserConfiguration.singleton().OnDemandAutosaveFiletype = Nothing
                End If
                ' Templates are inserted at index 0, so the recipe's template becomes the most
                ' recent entry and older ones shift down.
                If AutosaveSettings.ContainsKey("FilenameTemplate") Then _
                    UserConfiguration.singleton().RecentOnDemandAutosaveFilenameTemplate.Insert(0, AutosaveSettings("FilenameTemplate"))
                If AutosaveSettings.ContainsKey("OutputPathTemplate") Then _
                    UserConfiguration.singleton().RecentOnDemandAutosaveOutputPathTemplate.Insert(0, AutosaveSettings("OutputPathTemplate"))

                'Reset all the data settings
                If AutosaveSettings.ContainsKey("ThreeDGraphImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave._3dGraphImage = AutosaveSettings("ThreeDGraphImage")
                ' Like the 3D graph image flag above it, each image flag is written only when its
                ' key is present, so missing keys keep the previous choices.
                If AutosaveSettings.ContainsKey("ColorContourImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.ColorContourImage = AutosaveSettings("ColorContourImage")
                If AutosaveSettings.ContainsKey("DiagonalsImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.DiagonalsImage = AutosaveSettings("DiagonalsImage")
                If AutosaveSettings.ContainsKey("HorizontalCenterlineImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.HorizontalCenterlineImage = AutosaveSettings("HorizontalCenterlineImage")
                If AutosaveSettings.ContainsKey("TopBottomEdgesImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.TopBottomEdgesImage = AutosaveSettings("TopBottomEdgesImage")
                If AutosaveSettings.ContainsKey("VerticalCenterlineImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.VerticalCenterlineImage = AutosaveSettings("VerticalCenterlineImage")
                If AutosaveSettings.ContainsKey("LeftRightEdgesImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.LeftRightEdgesImage = AutosaveSettings("LeftRightEdgesImage")
                If AutosaveSettings.ContainsKey("PhaseImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.PhaseImage = AutosaveSettings("PhaseImage")
                If AutosaveSettings.ContainsKey("DisplacementImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.DisplacementImage = AutosaveSettings("DisplacementImage")
                If AutosaveSettings.ContainsKey("SurfaceImage") Then _
                    UserConfiguration.singleton().ImageFilesToSave.SurfaceImage = AutosaveSettings("SurfaceImage")
                ' RtaSettings is replaced only when all three RTA keys exist. When one is missing,
                ' the previous RtaSettings object is kept as a whole rather than merged.
                If AutosaveSettings.ContainsKey("RTA_SaveFileSettings") And AutosaveSettings.ContainsKey("RTA_ReportSummary") And AutosaveSettings.ContainsKey("RTA_ReportContent") Then
                    UserConfiguration.singleton().RtaSettings = New RecipeTool.RtaSettings
                    UserConfiguration.singleton().RtaSettings.SaveFileSettings = AutosaveSettings("RTA_SaveFileSettings")
                    UserConfiguration.singleton().RtaSettings.ReportSummary = AutosaveSettings("RTA_ReportSummary")
                    UserConfiguration.singleton().RtaSettings.ReportContent = AutosaveSettings("RTA_ReportContent")
                End If
            Else
                ' A recipe without an Autosave section turns autosave off, but it leaves the file
                ' type, templates and image flags as they were.
                UserConfiguration.singleton().OnDemandAutosaveEnabled = False
            End If

            ' ISM settings are applied on ISM equipment or when ISM is simulated, and only if the
            ' recipe has an ISM section. Problems are collected in strError and reported together
            ' further down.
            If (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.ISM Or Globals.singleton.SimulateISM) AndAlso AdditionalParams.ContainsKey("ISM") Then
                Dim IsmSettings = AdditionalParams("ISM")
                Dim NumISMAkx_Track_Setting As Integer
                Dim strError As String
                ' A successful WaferType parse sets how many quadrant akx_track settings are
                ' expected. If the parse fails, that count stays 0 and the quadrant check below is
                ' skipped.
                If IsmSettings.ContainsKey("WaferType") Then
                    Try
                        Globals.singleton.CurrentIsmSettings.WaferType = [Enum].Parse(GetType(frmIsmSettings.IsmSettings.WaferTypeValue), IsmSettings("WaferType"))
                        NumISMAkx_Track_Setting = frmIsmSettings.IsmSettings.RequiredInspectionImages(Globals.singleton.CurrentIsmSettings.WaferType)
                    Catch ex As Exception
                        strError = "Unable to determine WaferType."
                    End Try
                End If

                ' Load the PartTracker settings into globals
                Globals.singleton.CurrentIsmSettings.PartTrackingSettings.Clear()
                ' The part tracking list was emptied just above, so it holds only this recipe's
                ' quadrants. DieSize must be "width,height", for example "1200,800" gives a 1200
                ' by 800 size, while "1200" or "1200,x" records an error.
                If IsmSettings.ContainsKey("DieSize") Then
                    Dim vals As String() = IsmSettings("DieSize").Split(",")
                    Dim val As Integer
                    If vals.Count <> 2 Then
                        strError = "Unable to determine DieSize."
                    End If
                    If String.IsNullOrWhiteSpace(strError) Then
                        If Not Integer.TryParse(vals(0), val) Then
                            strError = "Unable to determine DieSize Width."
                        End If
                        If String.IsNullOrWhiteSpace(strError) Then
                            If Not Integer.TryParse(vals(1), val) Then
                                strError = "Unable to determine DieSize Height."
                            End If
                        End If
                    End If

                    ' The size is assigned only when both parts parse; otherwise the previous
                    ' DieSize is kept.
                    If vals.Count = 2 AndAlso Integer.TryParse(vals(0), val) AndAlso Integer.TryParse(vals(1), val) Then
                        Globals.singleton.CurrentIsmSettings.DieSize = New Size(vals(0), vals(1))
                    End If

                    ' The quadrant check runs only inside the DieSize branch. The recipe must hold
                    ' exactly the expected number of extra akx_track entries, named
                    ' IsmWaferQuadrant1 through IsmWaferQuadrantN; with two expected, keys
                    ' IsmWaferQuadrant1 and IsmWaferQuadrant2.
                    If NumISMAkx_Track_Setting > 0 Then
                        If Not mRecipeTool.Recipe.AdditionalAkxTrack.Count = NumISMAkx_Track_Setting Then
                            strError += vbLf & "Incorrect number of akx_track settings."
                        Else
                            For x = 1 To NumISMAkx_Track_Setting
                                If Not mRecipeTool.Recipe.AdditionalAkxTrack.ContainsKey("IsmWaferQuadrant" & x.ToString) Then
                                    strError += vbLf & "Missing IsmWaferQuadrant" & x.ToString & "akx_track settings"
                                    ' The loop stops at the first missing quadrant, and the
                                    ' entries already added before it stay in the list.
                                    Exit For
                                Else
                                    ' Each quadrant is added as a new AKMFile built from the byte
                                    ' array that the stored entry saves to.
                                    Globals.singleton.CurrentIsmSettings.PartTrackingSettings.Add(New AKMFile(mRecipeTool.Recipe.AdditionalAkxTrack("IsmWaferQuadrant" & x.ToString).save_to_byte_array)) 'Load the PartTracing setting or dataMatrix templates
                                End If
                            Next
                        End If
                    End If

                End If

                If IsmSettings.ContainsKey("AutoMode") Then
                    Dim BoolVal As Boolean
                    ' Boolean.TryParse accepts "True" or "False" in any letter case. Anything else
                    ' is reported and leaves AutoMode unchanged.
                    If Boolean.TryParse(IsmSettings("AutoMode"), BoolVal) Then
                        Globals.singleton.CurrentIsmSettings.AutoMode = BoolVal
                    Else
                        strError += vbLf & "Invalid 'AutoMode' setting."
                    End If
                End If

                If IsmSettings.ContainsKey("MeasurementConfiguration") Then
                    Try
                        Globals.singleton.CurrentIsmSettings.MeasurementConfiguration = [Enum].Parse(GetType(frmIsmSettings.IsmSettings.MeasurementConfigurationValue), IsmSettings("MeasurementConfiguration"))
                    Catch ex As Exception
                        strError += vbLf & "Invalid 'MeasurementConfiguration' setting."
                    End Try
                End If

                ' All collected problems appear in one dialog. The settings applied below are not
                ' checked into strError.
                If Not String.IsNullOrWhiteSpace(strError) Then
                    MessageBox.Show("Errors occurred loading the following ISM-related settings: " & vbLf & vbLf & strError, "Load Recipe Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                ' Without a ChuckReferenceData entry the reference is cleared, so a previous
                ' recipe's chuck data is not carried over.
                If mRecipeTool.Recipe.AKMFile.exists("ChuckReferenceData") Then
                    Dim chuckReferenceData As New akx_disp
                    chuckReferenceData.disp = mRecipeTool.Recipe.AKMFile.extract_Displacement("ChuckReferenceData")
                    Globals.singleton.CurrentIsmSettings.ChuckReferenceData = chuckReferenceData
                Else
                    Globals.singleton.CurrentIsmSettings.ChuckReferenceData = Nothing
                End If

                'Mimelia Grating position
                If IsmSettings.ContainsKey("Measurement1GratingPosition") Then
                    ' Grating positions are built from the raw string by the Single_w_length
                    ' constructor.
                    Globals.singleton.CurrentIsmSettings.Measurement1GratingPosition = New Single_w_length(IsmSettings("Measurement1GratingPosition"))
                End If
                If IsmSettings.ContainsKey("Measurement2GratingPosition") Then
                    Globals.singleton.CurrentIsmSettings.Measurement2GratingPosition = New Single_w_length(IsmSettings("Measurement2GratingPosition"))
                End If

                ' Exposure counts and times, like the grating values, are assigned straight from
                ' the string, with no parse check in this method.
                If IsmSettings.ContainsKey("ExternalCameraExposureCount") Then Globals.singleton.CurrentIsmSettings.ExternalCameraExposureCount = IsmSettings("ExternalCameraExposureCount")


                If IsmSettings.ContainsKey("Measurement1CameraExposureCount") Then Globals.singleton.CurrentIsmSettings.Measurement1CameraExposureCount = IsmSettings("Measurement1CameraExposureCount")
                If IsmSettings.ContainsKey("Measurement2CameraExposureCount") Then Globals.singleton.CurrentIsmSettings.Measurement2CameraExposureCount = IsmSettings("Measurement2CameraExposureCount")

                If IsmSettings.ContainsKey("ExternalCameraExposureTime") Then
                    Globals.singleton.CurrentIsmSettings.ExternalCameraExposureTime = IsmSettings("ExternalCameraExposureTime")
                    ' An open external inspection window gets the new exposure at once; otherwise
                    ' only the stored setting changes.
                    If Not mExternalInspectionWindow Is Nothing Then
                        mExternalInspectionWindow.CameraExposureTime = Globals.singleton.CurrentIsmSettings.ExternalCameraExposureTime
                    End If
                End If

                If IsmSettings.ContainsKey("ExternalCameraEdgeDetectionBinarizationThresholds") Then
                    Globals.singleton.CurrentIsmSettings.EdgeDetectionBinarizationThresholds = New MinMax_t(IsmSettings("ExternalCameraEdgeDetectionBinarizationThresholds"))
                End If

                If IsmSettings.ContainsKey("MoldedDefectDetectionTrim") Then
                    Globals.singleton.CurrentIsmSettings.MoldedDefectDetectionTrim = IsmSettings("MoldedDefectDetectionTrim")
                End If

                ' A fresh BlobAnalysisSettings is built. If any of the four blob keys is present
                ' it replaces the current one whole, so fields without a key take the fresh
                ' object's values, not the previous ones.
                Dim NewBlobSettings As New BlobAnalysisSettings
                Dim BlobSetingloaded As Boolean = False
                If IsmSettings.ContainsKey("MoldedDefectDetectionBlobDiscontinuityDistance") Then
                    NewBlobSettings.BlobDiscontinuityDistance = IsmSettings("MoldedDefectDetectionBlobDiscontinuityDistance")
                    BlobSetingloaded = True
                End If
                If IsmSettings.ContainsKey("MoldedDefectDetectionMinimumBlobHeight") Then
                    NewBlobSettings.MinimumBlobHeight = IsmSettings("MoldedDefectDetectionMinimumBlobHeight")
                    BlobSetingloaded = True
                End If
                If IsmSettings.ContainsKey("MoldedDefectDetectionMinimumBlobPixels") Then
                    NewBlobSettings.MinimumBlobPixels = IsmSettings("MoldedDefectDetectionMinimumBlobPixels")
                    BlobSetingloaded = True
                End If
                If IsmSettings.ContainsKey("MoldedDefectDetectionMinimumBlobWidth") Then
                    NewBlobSettings.MinimumBlobWidth = IsmSettings("MoldedDefectDetectionMinimumBlobWidth")
                    BlobSetingloaded = True
                End If
                ' When no blob key is present, the previous blob analysis settings stay in place.
                If BlobSetingloaded Then
                    Globals.singleton.CurrentIsmSettings.MoldedDefectDetectionBlobAnalysisSettings = NewBlobSettings
                End If

            End If
        End If

    End Sub

#End Region ' Recipe tool support

End Class
