' Restores the camera lens from a recipe's parameter sections and, on save, writes the form's
' current hardware and user settings back into the recipe. ConfigureLensController picks a lens
' section by the controller's exact type and checks the recipe's preset against the controller's
' stored presets, asking the user when they differ. It reads what UpdateRecipeExternals writes: a
' "Model" made of a brand prefix plus the controller model, Iris/Zoom/Focus values, and a preset
' string. UpdateRecipeExternals removes most sections it owns and rebuilds them from global
' singletons, so nothing stale from an earlier load survives. The remaining handlers toggle the
' gauge summary window, reset acquisition indexing and drop chuck reference data after a save.
Imports System.Drawing.Imaging
Imports System.ComponentModel

Imports VelmeRel.Algorithms
Imports VelmeRel.Atalasoft
Imports VelmeRel.dotAnnotateExtensions.Atalasoft.Annotation
Imports VelmeRel.Recipe
Imports VelmeRel.Engine
Imports VelmeRel.UI.Atalasoft
Imports VelmeRel.Utility.Extensions.System
Imports VelmeRel.Recipe.Applications
Imports VelmeRel.Recipe.Utilities
Imports VelmeRel.LensController
Imports VelmeRel.LensController.PresetManager
Imports SurfaceMeasurement.ISM_Common

Imports Atalasoft.Imaging
Imports Atalasoft.Annotate
Imports Atalasoft.dotAnnotateExtensions
Imports Atalasoft.Imaging.WinControls
Imports VelmeRel.Atalasoft.Annotation
Imports VelmeRel.UI.Atalasoft.Annotations
Imports VelmeRel.Utility.Extensions.Calibration
Imports VelmeRel.Algorithms.StageMetrology

Imports SurfaceMeasurement.Exceptions
Imports VelmeRel.Algorithms.Warpage
Imports VelmeRel.Algorithms.Displacement
Imports VelmeRel.Algorithms.DataCalculations
Imports VelmeRel.Engine.Drivers
Imports Basler.Pylon
Imports VelmeRel.AtalasoftSupport

Partial Public Class frmMain
    Inherits Form

#Region "Fields"

#End Region ' Fields

#Region "Methods"


    ''' <summary>
    ''' Throws on null arguments or an unsupported controller type, and returns without touching the
    ''' lens when no lens section exists or the model does not match. Otherwise it takes one of four
    ''' paths: no stored preset by that name, a stored preset that matches, a mismatch the user
    ''' overwrites, or a mismatch the user keeps.
    ''' </summary>
    Private Sub ConfigureLensController(ByVal myParameterDictionary As ParameterDictionary, ByVal LensControl As LensControl)
        If myParameterDictionary Is Nothing Then Throw New Exception("ParameterDictionary cannot be null.")
        If LensControl Is Nothing Then Throw New Exception("LensControl cannot be null.")

        Dim LensControlKey As String

        ' The type test is exact, so a subclass of either controller falls through to the
        ' unsupported-type exception. A Computar lens prefers its own key and falls back to the
        ' generic one; a Telrovex lens reads only the generic key.
        If LensControl.GetType Is GetType(ComputarLensControl) Then
            If myParameterDictionary.ContainsKey("ComputarLensControl") Then
                LensControlKey = "ComputarLensControl"
            ElseIf myParameterDictionary.ContainsKey("CameraLensControl") Then
                LensControlKey = "CameraLensControl"
            End If
        ElseIf LensControl.GetType Is GetType(TelrovexLensControl) Then
            If myParameterDictionary.ContainsKey("CameraLensControl") Then
                LensControlKey = "CameraLensControl"
            End If
        Else
            Throw New Exception("Unsupported LensController type:" & LensControl.GetType.Name)
        End If


        ' LensControlKey stays Nothing when neither key is present, and IsNullOrWhiteSpace treats
        ' that as empty, so the lens is left alone.
        If Not String.IsNullOrWhiteSpace(LensControlKey) Then
            Dim myParams As Dictionary(Of String, String) = myParameterDictionary.Item(LensControlKey)

            ' This is a substring test because the saved model is a prefix plus the controller
            ' model. For example, "Computar " & Model contains Model. A missing "Model" key throws
            ' KeyNotFoundException.
            If myParams.Item("Model").Contains(LensControl.Model) Then
                Dim myPreset As Preset
                If myParams.ContainsKey("Preset") Then
                    ' The string parsed here is the one UpdateRecipeExternals stores from
                    ' NIZF_as_CSV.
                    myPreset = New Preset(myParams.Item("Preset"))

                    ' The match is by name only, and String.Equals compares ordinally and with
                    ' case. "Preset A" and "preset a" are different presets.
                    Dim myFoundPreset As Preset = (From p As Preset In LensControl.Presets Where p.Name.Equals(myPreset.Name)).FirstOrDefault
                    If myFoundPreset Is Nothing Then ' no preset found
                        ' The new preset is registered before its unset values are filled in from
                        ' the recipe. A missing recipe key throws, and non-numeric text makes CInt
                        ' throw.
                        LensControl.AddPreset(myPreset)
                        '
                        'If an iris, zoom or focus value is not defined 
                        'in the preset, fill in the value from the recipe
                        '
                        If Not myPreset.Iris.HasValue Then
                            myPreset.Iris = CInt(myParams.Item("Iris"))
                        End If
                        If Not myPreset.Zoom.HasValue Then
                            myPreset.Zoom = CInt(myParams.Item("Zoom"))
                        End If
                        If Not myPreset.Focus.HasValue Then
                            myPreset.Focus = CInt(myParams.Item("Focus"))
                        End If

                        LensControl.ConfigureLens(myPreset)
                    Else
                        '
                        'If the preset values are not the same, prompt the user
                        'to replace the value
                        '
                        If myFoundPreset.Iris.HasValue AndAlso myPreset.Iris.HasValue AndAlso myFoundPreset.Iris.Value = myPreset.Iris.Value OrElse Not myFoundPreset.Iris.HasValue AndAlso Not myPreset.Iris.HasValue Then
                            If myFoundPreset.Zoom.HasValue AndAlso myPreset.Zoom.HasValue AndAlso myFoundPreset.Zoom.Value = myPreset.Zoom.Value OrElse Not myFoundPreset.Zoom.HasValue AndAlso Not myPreset.Zoom.HasValue Then
                                If myFoundPreset.Focus.HasValue AndAlso myPreset.Focus.HasValue AndAlso myFoundPreset.Focus.Value = myPreset.Focus.Value OrElse Not myFoundPreset.Focus.HasValue AndAlso Not myPreset.Focus.HasValue Then
                                    ' When all three match, the stored preset stays current and
                                    ' the lens is driven from the recipe's top-level
                                    ' Iris/Zoom/Focus through an unnamed preset. Exit Sub skips
                                    ' the prompt.
                                    LensControl.CurrentPreset = myFoundPreset
                                    ' Configure the lens with defined recipe parameters
                                    Dim p As New Preset()
                                    p.Iris = CInt(myParams.Item("Iris"))
                                    p.Zoom = CInt(myParams.Item("Zoom"))
                                    p.Focus = CInt(myParams.Item("Focus"))
                                    LensControl.ConfigureLens(p)
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Reached whenever any of the three values differs between the stored and
                        ' recipe presets.
                        Select Case System.Windows.Forms.MessageBox.Show("Overwrite the '" & myFoundPreset.Name &
                                                                         "' preset with the settings defined in the recipe?",
                                                                         "Preset Mismatch Warning",
                                                                         System.Windows.Forms.MessageBoxButtons.YesNo,
                                                                         System.Windows.Forms.MessageBoxIcon.Exclamation)
                            Case System.Windows.Forms.DialogResult.Yes
                                ' Yes: the stored preset is replaced by the recipe's, its gaps are
                                ' filled from the recipe values, and the lens is configured.
                                LensControl.OverwritePreset(myPreset)
                                '
                                'If an iris, zoom or focus value is not defined 
                                'in the preset, fill in the value from the recipe
                                '
                                If Not myPreset.Iris.HasValue Then
                                    myPreset.Iris = CInt(myParams.Item("Iris"))
                                End If
                                If Not myPreset.Zoom.HasValue Then
                                    myPreset.Zoom = CInt(myParams.Item("Zoom"))
                                End If
                                If Not myPreset.Focus.HasValue Then
                                    myPreset.Focus = CInt(myParams.Item("Focus"))
                                End If
                                LensControl.ConfigureLens(myPreset)
                                Exit Sub
                            ' No: only CurrentPreset is set, to an unnamed preset of the recipe
                            ' values. Unlike the other branches, ConfigureLens is not called here.
                            Case System.Windows.Forms.DialogResult.No
                                ' Do not let the lens control object change presets
                                ' as it identifies the closest preset based on iris,zoom and focus
                                ' Instead maintain that we are working with the found preset
                                myPreset = New Preset()
                                myPreset.Iris = CInt(myParams.Item("Iris"))
                                myPreset.Zoom = CInt(myParams.Item("Zoom"))
                                myPreset.Focus = CInt(myParams.Item("Focus"))
                                LensControl.CurrentPreset = myPreset
                        End Select
                    End If

                Else
                    ' Do not let the lens control object change presets
                    ' as it identifies the closest preset based on iris,zoom and focus
                    ' Instead maintain that we are working with the found preset
                    myPreset = New Preset()
                    ' With no Preset entry, the recipe's Iris/Zoom/Focus become the current
                    ' unnamed preset and are also applied to the lens.
                    myPreset.Iris = CInt(myParams.Item("Iris"))
                    myPreset.Zoom = CInt(myParams.Item("Zoom"))
                    myPreset.Focus = CInt(myParams.Item("Focus"))
                    LensControl.CurrentPreset = myPreset
                    ' Configure the lens with defined recipe parameters
                    LensControl.ConfigureLens(myPreset)

                End If

            End If
        End If

    End Sub

    Private Sub tsmiSaveRecipe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mRecipeTool.SaveRecipe()
    End Sub

    ''' <summary>
    ''' Hands the recipe being saved to UpdateRecipeExternals so it carries this form's hardware and
    ''' configuration state.
    ''' </summary>
    Private Sub mRecipeTool_SavingAkxRecipe(ByVal sender As Object, ByVal Recipe As akx_recipe)
        UpdateRecipeExternals(Recipe)
    End Sub

    ''' <summary>
    ''' Each section is cleared before it is rewritten, so a device or option that is now absent
    ''' leaves no old values behind. Metadata keys are the exception: they are overwritten without
    ''' being removed.
    ''' </summary>
    Private Sub UpdateRecipeExternals(ByVal Recipe As akx_recipe)
        ' Part tracking settings are stored as a byte array. Without a tracking form the field is
        ' cleared.
        If Globals.Singleton.PartTrackingForm IsNot Nothing Then
            Recipe.akx_track = Globals.Singleton.PartTrackingForm.SaveSettingsAsByte
        Else
            Recipe.akx_track = Nothing
        End If

        ' Save Exposure Time (ExposureTime field of global_properties.
        If myCameraForm IsNot Nothing Or myDFPCameraForm IsNot Nothing Then
            Dim Exposure1, Exposure2 As Single
            If Globals.Singleton.CameraControlWindow.DualExposureSupported _
            AndAlso Globals.Singleton.CameraControlWindow.DualExposureEnabled Then
                ' In dual-exposure mode both values are scaled and joined with a comma. For
                ' example, exposures 2 and 3 with a scale factor of 10 give "20,30", using
                ' Single.ToString under the current culture.
                Exposure1 = Globals.Singleton.CameraControlWindow.DualExposure_Exp1 * frmCameraControl.BrightnessParameter_ScaleFactor
                Exposure2 = Globals.Singleton.CameraControlWindow.DualExposure_Exp2 * frmCameraControl.BrightnessParameter_ScaleFactor
                Recipe.ExposureTime = Exposure1.ToString & "," & Exposure2.ToString
            Else
                ' Single exposure copies the driver's ShutterSpeed property value as-is, with no
                ' scaling.
                Recipe.ExposureTime = CType(DriverMgr.singleton.drv_camera, IDriver).global_properties.Item("ShutterSpeed").val
            End If

        End If

        ' The dictionary must exist before the removals and SetValue calls below.
        If Recipe.AdditionalParameters Is Nothing Then Recipe.AdditionalParameters = New VelmeRel.Recipe.ParameterDictionary

        ' All three lens sections are dropped, but only CameraLensControl is rewritten. A re-saved
        ' recipe therefore reaches ConfigureLensController through the CameraLensControl fallback,
        ' even for a Computar lens.
        If Recipe.AdditionalParameters.ContainsKey("ComputarLensControl") Then
            Recipe.AdditionalParameters.Remove("ComputarLensControl")
        End If
        If Recipe.AdditionalParameters.ContainsKey("CameraLensControl") Then
            Recipe.AdditionalParameters.Remove("CameraLensControl")
        End If
        If Recipe.AdditionalParameters.ContainsKey("Camera2LensControl") Then
            Recipe.AdditionalParameters.Remove("Camera2LensControl")
        End If
        If Globals.Singleton.CameraLensControl IsNot Nothing Then
            Dim LensModel As String = Nothing
            ' The type test is exact. Any other controller type leaves LensModel Nothing, and no
            ' lens section is written.
            If Globals.Singleton.CameraLensControl.GetType Is GetType(VelmeRel.LensController.ComputarLensControl) Then
                LensModel = "Computar"
            ElseIf Globals.Singleton.CameraLensControl.GetType Is GetType(VelmeRel.LensController.TelrovexLensControl) Then
                LensModel = "Velmerel"
            End If
            If Not String.IsNullOrWhiteSpace(LensModel) Then
                With Globals.Singleton.CameraLensControl
                    ' The prefix plus model string is what the load side checks with Contains.
                    Recipe.AdditionalParameters.SetValue("CameraLensControl", "Model", LensModel & " " & Globals.Singleton.CameraLensControl.Model)
                    Dim CurrentPreset As Preset = Globals.Singleton.CameraLensControl.CurrentPreset
                    ' The current preset must have Iris, Zoom and Focus all set. Nullable.Value
                    ' throws InvalidOperationException otherwise.
                    Recipe.AdditionalParameters.SetValue("CameraLensControl", "Iris", CurrentPreset.Iris.Value)
                    Recipe.AdditionalParameters.SetValue("CameraLensControl", "Zoom", CurrentPreset.Zoom.Value)
                    Recipe.AdditionalParameters.SetValue("CameraLensControl", "Focus", CurrentPreset.Focus.Value)
                    ' For a named preset, the stored preset of that name is looked up and saved in
                    ' full. This lets the load side re-create it or compare it value by value. If
                    ' no stored preset has that name, FirstOrDefault gives Nothing.
                    If Not String.IsNullOrWhiteSpace(CurrentPreset.Name) Then
                        ' find associated preset.
                        CurrentPreset =
                           (From p As Preset In Globals.Singleton.CameraLensControl.Presets
                            Where p.Name = CurrentPreset.Name).FirstOrDefault
                        Recipe.AdditionalParameters.SetValue("CameraLensControl", "Preset", CurrentPreset.NIZF_as_CSV)
                    End If
                End With
            End If
        End If

        ' The scanning-camera section and its two embedded files are removed on every save and
        ' re-added only while the scanner is initialized.
        If Recipe.AdditionalParameters.ContainsKey("ScanningCamera") Then Recipe.AdditionalParameters.Remove("ScanningCamera")
        If Recipe.AKMFile.exists("CodeScanRegions.akx_partition") Then Recipe.AKMFile.remove("CodeScanRegions.akx_partition")
        If Recipe.AKMFile.exists("CodeScanSettings.akx_scan") Then Recipe.AKMFile.remove("CodeScanSettings.akx_scan")
        If Globals.Singleton.ScanningCamera.Initialized Then
            Recipe.AdditionalParameters.SetValue("ScanningCamera", "CameraExposureTime", Globals.Singleton.ScanningCamera.CameraExposureTime.ToString)
            ' Regions and scan settings are embedded as XML strings under fixed file names inside
            ' the recipe archive.
            Recipe.AKMFile.add(Globals.Singleton.ScanningCamera.Regions.ToXmlString, "CodeScanRegions.akx_partition")
            Recipe.AKMFile.add(Globals.Singleton.ScanningCamera.ScanSettings.ToXmlString, "CodeScanSettings.akx_scan")
        End If

        ' Each metadata field is saved together with its Required flag, so both travel with the
        ' recipe.
        Recipe.AdditionalParameters.SetValue("Metadata", "LotId", UserConfiguration.Singleton.Metadata.LotId)
        Recipe.AdditionalParameters.SetValue("Metadata", "LotIdRequired", UserConfiguration.Singleton.Metadata.LotIdRequired)

        Recipe.AdditionalParameters.SetValue("Metadata", "OperatorId", UserConfiguration.Singleton.Metadata.OperatorId)
        Recipe.AdditionalParameters.SetValue("Metadata", "OperatorIdRequired", UserConfiguration.Singleton.Metadata.OperatorIdRequired)

        Recipe.AdditionalParameters.SetValue("Metadata", "ProductId", UserConfiguration.Singleton.Metadata.ProductId)
        Recipe.AdditionalParameters.SetValue("Metadata", "ProductIdRequired", UserConfiguration.Singleton.Metadata.ProductIdRequired)

        Recipe.AdditionalParameters.SetValue("Metadata", "SerialNumberId", UserConfiguration.Singleton.Metadata.SerialNumberId)
        Recipe.AdditionalParameters.SetValue("Metadata", "SerialNumberIdRequired", UserConfiguration.Singleton.Metadata.SerialNumberIdRequired)

        Recipe.AdditionalParameters.SetValue("Metadata", "TestId", UserConfiguration.Singleton.Metadata.TestId)
        Recipe.AdditionalParameters.SetValue("Metadata", "TestIdRequired", UserConfiguration.Singleton.Metadata.TestIdRequired)

        ' On-Demand Autosave
        If Recipe.AdditionalParameters.ContainsKey("Autosave") Then Recipe.AdditionalParameters.Remove("Autosave")
        ' The Autosave section is rebuilt only when on-demand autosave is enabled. When it is
        ' disabled, the recipe ends up with no Autosave section at all.
        If UserConfiguration.Singleton.OnDemandAutosaveEnabled Then
            If UserConfiguration.Singleton.OnDemandAutosaveFiletype.HasValue Then
                Recipe.AdditionalParameters.SetValue("Autosave", "FileType", UserConfiguration.Singleton.OnDemandAutosaveFiletype.Value.ToString)
            Else
                Recipe.AdditionalParameters.RemoveChildKey("Autosave", "FileType")
            End If
            ' Only the first entry of each recent-template list is stored.
            Recipe.AdditionalParameters.SetValue("Autosave", "FilenameTemplate", UserConfiguration.Singleton.RecentOnDemandAutosaveFilenameTemplate(0))
            Recipe.AdditionalParameters.SetValue("Autosave", "OutputPathTemplate", UserConfiguration.Singleton.RecentOnDemandAutosaveOutputPathTemplate(0))

            ' One boolean per result image type records which images autosave writes.
            Recipe.AdditionalParameters.SetValue("Autosave", "ThreeDGraphImage", UserConfiguration.Singleton.ImageFilesToSave._3dGraphImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "ColorContourImage", UserConfiguration.Singleton.ImageFilesToSave.ColorContourImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "DiagonalsImage", UserConfiguration.Singleton.ImageFilesToSave.DiagonalsImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "HorizontalCenterlineImage", UserConfiguration.Singleton.ImageFilesToSave.HorizontalCenterlineImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "TopBottomEdgesImage", UserConfiguration.Singleton.ImageFilesToSave.TopBottomEdgesImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "VerticalCenterlineImage", UserConfiguration.Singleton.ImageFilesToSave.VerticalCenterlineImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "LeftRightEdgesImage", UserConfiguration.Singleton.ImageFilesToSave.LeftRightEdgesImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "PhaseImage", UserConfiguration.Singleton.ImageFilesToSave.PhaseImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "DisplacementImage", UserConfiguration.Singleton.ImageFilesToSave.DisplacementImage)
            Recipe.AdditionalParameters.SetValue("Autosave", "SurfaceImage", UserConfiguration.Singleton.ImageFilesToSave.SurfaceImage)

            ' The RTA report settings are written only when an RtaSettings object exists.
            If UserConfiguration.Singleton.RtaSettings IsNot Nothing Then
                Recipe.AdditionalParameters.SetValue("Autosave", "RTA_SaveFileSettings", UserConfiguration.Singleton.RtaSettings.SaveFileSettings)
                Recipe.AdditionalParameters.SetValue("Autosave", "RTA_ReportSummary", UserConfiguration.Singleton.RtaSettings.ReportSummary)
                Recipe.AdditionalParameters.SetValue("Autosave", "RTA_ReportContent", UserConfiguration.Singleton.RtaSettings.ReportContent)
            Else
                Recipe.AdditionalParameters.RemoveChildKey("Autosave", "RTA_SaveFileSettings")
                Recipe.AdditionalParameters.RemoveChildKey("Autosave", "RTA_ReportSummary")
                Recipe.AdditionalParameters.RemoveChildKey("Autosave", "RTA_ReportContent")
            End If
        End If

        ' The ISM section is removed on every save and rebuilt only for stress/stiffness equipment
        ' or when ISM is simulated. `Or` evaluates both operands.
        If Recipe.AdditionalParameters.ContainsKey("ISM") Then Recipe.AdditionalParameters.Remove("ISM")
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.iSTRESS_STIFFNESS Or Globals.Singleton.SimulateISM Then
            Recipe.AdditionalParameters.SetValue("ISM", "AutoMode", Globals.Singleton.CurrentIsmSettings.AutoMode.ToString)
            ' Every quadrant tracking file is removed, matched by its lower-cased name prefix; with
            ' a die size, the current ones are added again below.
            ' Remove any existing akx_track files from the list
            Dim TrackFilesToRemove As List(Of String) = (From x As AKMFile.content_item_t In Recipe.AKMFile.contents
                                                         Where x.name.ToLower.StartsWith("ismwaferquadrant")
                                                         Select x.name).ToList

            For Each TrackFile As String In TrackFilesToRemove
                Recipe.AKMFile.remove(TrackFile)
            Next

            ' The die size is stored as "width, height". For example, a die 10 wide and 12 high is
            ' stored as "10, 12". Tracking files are saved only when a die size is set.
            If Globals.Singleton.CurrentIsmSettings.DieSize IsNot Nothing Then
                Recipe.AdditionalParameters.SetValue("ISM",
                                                     "DieSize",
                                                     Globals.Singleton.CurrentIsmSettings.DieSize.Value.Width & ", " &
                                                     Globals.Singleton.CurrentIsmSettings.DieSize.Value.Height)
                ' Save AKX tracking settings files
                Recipe.AdditionalAkxTrack.Clear()
                ' Track files are numbered in enumeration order from 1, as the loader reads them; the
                ' third file, for example, is stored as "IsmWaferQuadrant3akx_track".
                Dim i As Integer = 1
                For Each TrackFile As AKMFile In Globals.Singleton.CurrentIsmSettings.PartTrackingSettings
                    ' The quadrant index and the fixed suffix are joined with no separator.
                    Recipe.AKMFile.add(TrackFile.save_to_byte_array, "IsmWaferQuadrant" & i.ToString & "akx_track")
                    i += 1
                Next

            Else
                ' Without a die size, the key is removed too.
                Recipe.AdditionalParameters.RemoveChildKey("ISM", "DieSize")

            End If
            ' Enum-like settings are stored through ToString.
            Recipe.AdditionalParameters.SetValue("ISM", "MeasurementConfiguration", Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration.ToString)
            Recipe.AdditionalParameters.SetValue("ISM", "WaferType", Globals.Singleton.CurrentIsmSettings.WaferType.ToString)

            ' The chuck displacement data is embedded as a file. When the settings hold none, any
            ' copy left from an earlier save is removed.
            If Globals.Singleton.CurrentIsmSettings.ChuckReferenceData IsNot Nothing Then
                Recipe.AKMFile.add(Globals.Singleton.CurrentIsmSettings.ChuckReferenceData.disp, "ChuckReferenceData")
            ElseIf Recipe.AKMFile.exists("ChuckReferenceData") Then
                Recipe.AKMFile.remove("ChuckReferenceData")
            End If

            ' Grating positions are stored as strings. The counts and exposure time are passed to
            ' SetValue directly.
            Recipe.AdditionalParameters.SetValue("ISM", "Measurement1GratingPosition", Globals.Singleton.CurrentIsmSettings.Measurement1GratingPosition.ToString)
            Recipe.AdditionalParameters.SetValue("ISM", "Measurement2GratingPosition", Globals.Singleton.CurrentIsmSettings.Measurement2GratingPosition.ToString)
            Recipe.AdditionalParameters.SetValue("ISM", "ExternalCameraExposureCount", Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureCount)
            Recipe.AdditionalParameters.SetValue("ISM", "Measurement1CameraExposureCount", Globals.Singleton.CurrentIsmSettings.Measurement1CameraExposureCount)
            Recipe.AdditionalParameters.SetValue("ISM", "Measurement2CameraExposureCount", Globals.Singleton.CurrentIsmSettings.Measurement2CameraExposureCount)

            Recipe.AdditionalParameters.SetValue("ISM", "ExternalCameraExposureTime", Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureTime)
            Recipe.AdditionalParameters.SetValue("ISM",
                         "ExternalCameraEdgeDetectionBinarizationThresholds",
                         Globals.Singleton.CurrentIsmSettings.EdgeDetectionBinarizationThresholds.ToString)

            ' The molded-defect blob analysis settings are flattened into four separate ISM keys.
            Recipe.AdditionalParameters.SetValue("ISM", "MoldedDefectDetectionBlobDiscontinuityDistance", Globals.Singleton.CurrentIsmSettings.MoldedDefectDetectionBlobAnalysisSettings.BlobDiscontinuityDistance)
            Recipe.AdditionalParameters.SetValue("ISM", "MoldedDefectDetectionMinimumBlobHeight", Globals.Singleton.CurrentIsmSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobHeight)
            Recipe.AdditionalParameters.SetValue("ISM", "MoldedDefectDetectionMinimumBlobPixels", Globals.Singleton.CurrentIsmSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobPixels)
            Recipe.AdditionalParameters.SetValue("ISM", "MoldedDefectDetectionMinimumBlobWidth", Globals.Singleton.CurrentIsmSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobWidth)
        End If
    End Sub

    ''' <summary>
    ''' After a save, the chuck reference data is removed from the in-memory recipe on ISM setups.
    ''' The next UpdateRecipeExternals adds it back while the settings still hold it.
    ''' </summary>
    Private Sub mRecipeTool_RecipeSaved(ByVal sender As Object, ByVal Recipe As akx_recipe)
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.iSTRESS_STIFFNESS Or Globals.Singleton.SimulateISM Then
            If Recipe.AKMFile.exists("ChuckReferenceData") Then
                Recipe.AKMFile.remove("ChuckReferenceData")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until a recipe tool exists. Otherwise it cycles the window: a hidden window is
    ''' shown, a visible active MDI child is hidden, and a visible inactive one is brought to the
    ''' front.
    ''' </summary>
    Private Sub tsmiGaugeResultSummary_Click(ByVal sender As Object, ByVal e As EventArgs)
        If mRecipeTool Is Nothing Then
            Exit Sub
        End If

        If Not myGaugeResultSummaryWindow.Visible Then
            myGaugeResultSummaryWindow.Show()
        ElseIf ActiveMdiChild Is myGaugeResultSummaryWindow Then
            myGaugeResultSummaryWindow.Hide()
        Else
            myGaugeResultSummaryWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the summary table also restarts RecipeProcessor's on-demand acquisition numbering.
    ''' </summary>
    Private Sub myGaugeResultSummaryWindow_TableReset(ByVal sender As Object)
        RecipeProcessor.singleton.ResetOnDemandAcqIndex()
    End Sub

    ''' <summary>
    ''' Indicates whether the Thermal Profiler is currently running
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ThermalProfiler As Boolean
        Get
            ' Both a never-created profiler and a disposed one report False, so a closed profiler
            ' reads as not running.
            If myThermalProfiler Is Nothing OrElse myThermalProfiler.IsDisposed Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' For the shadow moiré and DFP equipment families, sets surface and sample-position units to
    ''' microns and Iris to 0. Other equipment types are left unchanged.
    ''' </summary>
    Private Sub defaultParameters()

        Select Case VelmeRel.Engine.AnalysisEngine.singleton.Equipment
            Case AnalysisEngine.Equipment_t.SHADOW_MOIRE, AnalysisEngine.Equipment_t.SHADOW_RESONANCE, AnalysisEngine.Equipment_t.SHADOW_MOIRE_AND_RESONANCE,
                 AnalysisEngine.Equipment_t.DFP, AnalysisEngine.Equipment_t.DFP_RESONANCE, AnalysisEngine.Equipment_t.DFP_AND_RESONANCE
                ' Logic here because these NIZF parameters are required to do ANY type of analysis now.
                UserConfiguration.Singleton.SurfaceUnits = VelmeRel.Utility.Misc.ApplicationZunits.Microns
                UserConfiguration.Singleton.SamplePositionUnits = VelmeRel.Utility.Misc.ApplicationZunits.Microns
                UserConfiguration.Singleton.Iris = 0
        End Select

    End Sub

#End Region ' Methods

End Class
