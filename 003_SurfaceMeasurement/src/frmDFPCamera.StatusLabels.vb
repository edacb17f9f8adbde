' Supports the camera form's status-strip labels and region-of-interest handling: it keeps the ROI
' label and the part-tracking search area in step with the ROI annotation, opens the ROI edit and
' phase-amplitude dialogs from their labels, and writes the results back into the annotations or
' the recipe filters. Full-field image saving goes from the save dialog, which checks the
' extension, to SaveFullFieldImage, which halts the camera, burns the overlays and restarts
' capture. The phase-amplitude label's own text holds the current threshold, and each dialog reads
' it back from there. SetupDFPFilters and SurfaceGraphFooterTemplate build recipe data for the
' form's gauges and filters.
Imports VelmeRel
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms
Imports VelmeRel.Algorithms.Filters
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Engine
Imports VelmeRel.Utility
Imports Atalasoft.Annotate.UI
Imports VelmeRel.dotAnnotateExtensions
Imports Velmerel.StudioControls

Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds one "&lt;Name&gt;" placeholder per current gauge and, in part-warpage acquisition
    ''' mode, adds " (&lt;Name_PwfResult&gt;)"; entries are joined by the two literal characters
    ''' backslash and n, because VB does not treat "\n" as an escape. For gauges A and B outside
    ''' that mode the loop gives "&lt;A&gt;\n&lt;B&gt;\n", which becomes "&lt;A&gt;\n&lt;B&gt;".
    ''' </summary>
    Private Function SurfaceGraphFooterTemplate() As String
        Dim template As String
        Dim myGauges As List(Of AnalysisGaugeDefinition) = mRecipeTool.CurrentGauges()

        For Each myGauge In myGauges
            template &= "<" & myGauge.Name & ">"
            If mRecipeTool.Mode = RecipeTool.ModeValue.PartWarpageAcquisition Then
                template &= " (<" & myGauge.Name & "_PwfResult>)"
            End If
            template &= "\n"
        Next
        ' With no gauges the string is never assigned and stays Nothing, so this guard keeps
        ' Remove from running; when it does run, it strips the trailing two-character separator.
        If Not String.IsNullOrWhiteSpace(template) Then
            template = template.Remove(template.Length - 2, 2)
        End If
        Return template
    End Function

#Region "Recipe"

    ''' <summary>
    ''' Replaces any volumetric calibration filter on the recipe with one built from volCalib,
    ''' placed at the head of the list. Only the first filter matching each of the two type names is
    ''' removed. A Nothing calibration leaves the recipe with neither filter.
    ''' </summary>
    Public Shared Sub SetupDFPFilters(ByVal recipe As AnalysisRecipe, ByVal volCalib As VolumetricCalibration)
        Dim displFilts As List(Of IFilter) = recipe.LocalDisplacementFilters()
        Dim volCalFilt = displFilts.Where(Function(x) x.name = GetType(VolumetricCalibrationFilter).Name).FirstOrDefault
        If Not (volCalFilt Is Nothing) Then
            recipe.LocalDisplacementFilters.Remove(volCalFilt)
        End If

        ' Looks the list up again after the first removal before searching for the second filter
        ' type.
        displFilts = recipe.LocalDisplacementFilters()
        volCalFilt = displFilts.Where(Function(x) x.name = GetType(VolumetricCalibrationFilter2).Name).FirstOrDefault
        If Not (volCalFilt Is Nothing) Then
            recipe.LocalDisplacementFilters.Remove(volCalFilt)
        End If

        If volCalib Is Nothing Then
            Exit Sub
        End If

        Dim volCalFilt2 As IFilter

        ' If calibration coefficients have only 3 values, use the second volumetric filter.
        If volCalib.coefficients.Count = 3 Then
            volCalFilt2 = New VolumetricCalibrationFilter2()
            CType(volCalFilt2, VolumetricCalibrationFilter2).VolCalib = volCalib
        Else
            volCalFilt2 = New VolumetricCalibrationFilter()
            CType(volCalFilt2, VolumetricCalibrationFilter).VolCalib = volCalib
        End If

        ' Index 0 puts the calibration filter ahead of every displacement filter already in the
        ' list.
        recipe.LocalDisplacementFilters.Insert(0, volCalFilt2)

    End Sub

#End Region

#Region "Setup"

    ''' <summary>
    ''' Clips the rectangle in place (ByRef) to the camera image. Example: X=-10, Width=100 becomes
    ''' X=0, Width=90. With a width of 640, X=600 and Width=100 give Right=700, so Width becomes 40.
    ''' The left and top edges are clipped first, so the right and bottom checks use the corrected X
    ''' and Y.
    ''' </summary>
    Private Sub cropROIToView(ByRef myRectangle As Rectangle)
        ' Ensure that roi does not extended passed edge of image.
        If myRectangle.Left < 0 Then
            myRectangle.Width += myRectangle.Left
            myRectangle.X = 0
        End If

        If myRectangle.Top < 0 Then
            myRectangle.Height += myRectangle.Top
            myRectangle.Y = 0
        End If

        If myRectangle.Right >= myCameraResolution.Width Then
            myRectangle.Width = myCameraResolution.Width - myRectangle.X
        End If

        If myRectangle.Bottom >= myCameraResolution.Height Then
            myRectangle.Height = myCameraResolution.Height - myRectangle.Y
        End If
    End Sub

    ''' <summary>
    ''' Only PNG is offered. A name with the wrong extension gets an error box instead of being
    ''' saved. After a save, the folder is stored as the next starting directory.
    ''' </summary>
    Private Sub LaunchSaveFullFieldImageDialog()
        Dim SaveFileDialog As New SaveFileDialog()
        SaveFileDialog.ShowHelp = False
        SaveFileDialog.Title = "Save Full Field Image"
        SaveFileDialog.OverwritePrompt = True
        SaveFileDialog.InitialDirectory = UserConfiguration.Singleton.SaveImagePath
        SaveFileDialog.FileName = ""

        Dim SupportedImageFileTypes As New List(Of FileType)
        SupportedImageFileTypes.Add(New FileType("png", "PNG"))
        SaveFileDialog.Filter = FileType.AssembleFileDialogFilter(SupportedImageFileTypes)

        Dim FlowResult As DialogResult = SaveFileDialog.ShowDialog()
        If FlowResult = DialogResult.OK Then
            Dim FilePath As String = SaveFileDialog.FileName

            ' FilterIndex is 1-based, so it is shifted to index the list. The comparison is
            ' case-insensitive, so "Image.PNG" is accepted and "image.jpg" is not.
            If System.IO.Path.GetExtension(FilePath).ToLower() <> "." & SupportedImageFileTypes.Item(SaveFileDialog.FilterIndex - 1).Extension.ToLower() Then
                MessageBox.Show("The file cannot be saved." + vbCr + "Invalid filename specified.", "Save Full Field",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' If saving throws, the lines below do not run and the last-used folder stays
            ' unchanged.
            SaveFullFieldImage(FilePath)

            ' Stores the folder of the saved file in the user configuration and writes it out, so
            ' the next dialog opens there.
            Dim LastDirectory As String = System.IO.Path.GetDirectoryName(FilePath)
            UserConfiguration.Singleton.SaveImagePath = LastDirectory
            UserConfiguration.Singleton.Save()
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Throws for an empty name or any extension other than .png before touching the camera, so the
    ''' camera is not halted for input it will reject.
    ''' </summary>
    Private Sub SaveFullFieldImage(ByVal Filename As String)
        If String.IsNullOrWhiteSpace(Filename) Then
            Throw New Exception("Filename cannot be empty.")
        End If

        Dim fileExtension As String = System.IO.Path.GetExtension(Filename).ToLower()
        Dim encoder As Atalasoft.Imaging.Codec.ImageEncoder

        If fileExtension = ".png" Then
            encoder = New Atalasoft.Imaging.Codec.PngEncoder()
        Else
            Throw New Exception("The specified image file format is not currently supported.")
        End If

        ' Halt the camera capture.
        DriverMgr.singleton.drv_camera.halt()

        ' The Finally block restarts continuous capture into the shared global image buffer even
        ' when burning or saving throws.
        Try
            ' Burning draws the search-area and recipe annotation layers into the displayed image
            ' itself, so the saved file contains the overlays. The tracked-parts layer is burned
            ' only when it exists and has items.
            annvwrImageDisplay.Burn(Me.ROISearchAreaLayer, annvwrImageDisplay.Image)
            annvwrImageDisplay.Burn(Me.mRecipeTool.Layer, annvwrImageDisplay.Image)
            If Not TrackedPartsLayer Is Nothing AndAlso TrackedPartsLayer.Items.Count > 0 Then
                annvwrImageDisplay.Burn(Me.TrackedPartsLayer, annvwrImageDisplay.Image)
            End If

            Dim progress As Atalasoft.Imaging.ProgressEventHandler
            annvwrImageDisplay.Image.Save(Filename, encoder, progress)
        Finally
            ' Start camera capture.
            DriverMgr.singleton.drv_camera.grabContinuous(Atalasoft.Imaging.Memory.PixelMemory.PixelDataFromPixelMemory(Globals.Singleton().AtalasoftImage1), Globals.Singleton().AtalasoftImage1.RowStride, Globals.Singleton().AtalasoftImage1.PixelFormat)
        End Try
    End Sub

#End Region

#Region "Roi"

    ''' <summary>
    ''' Shrinks the longer side to match the shorter one, so 200x120 becomes 120x120. It then
    ''' redraws the viewer and updates the ROI label.
    ''' </summary>
    Private Sub SquareROIBounds()
        ' Square the ROI
        If myRegionOfInterest.Size.Width <= myRegionOfInterest.Size.Height Then
            myRegionOfInterest.Size = New SizeF(myRegionOfInterest.Size.Width, myRegionOfInterest.Size.Width)
        Else
            myRegionOfInterest.Size = New SizeF(myRegionOfInterest.Size.Height, myRegionOfInterest.Size.Height)
        End If
        annvwrImageDisplay.Refresh()

        UpdateRoiPositionLabel(myRegionOfInterest)
    End Sub

    ''' <summary>
    ''' Converts the ROI's pixel rectangle into a normalized rectangle relative to the camera
    ''' resolution, with a rectangular shape. It writes the result into the first search-area slot.
    ''' Nothing changes unless a tracking form exists and tracking is enabled.
    ''' </summary>
    Private Sub UpdateSearchArea()
        If myPartTrackingForm IsNot Nothing Then
            If myPartTrackingForm.PartTrackingEnabled() Then
                Dim SearchArea As New PartTracking.PartTracker.SearchAreaSettings( _
             New Algorithms.NormalizedRectangleWithShape( _
             New Algorithms.NormalizedRectangle( _
             New RectangleF(
             myRegionOfInterest.Location(),
             myRegionOfInterest.Size()
             ),
             myCameraResolution
             ), VelmeRel.Utility.Shape.Rectangle
             )
             )
                myPartTrackingForm.PartTracker.SearchArea(0) = SearchArea
            End If
        End If
    End Sub

    ''' <summary>
    ''' CInt rounds each coordinate to the nearest integer, using banker's rounding at .5. The angle
    ''' is appended only for a non-zero rotation.
    ''' </summary>
    Private Sub UpdateRoiPositionLabel(ByVal Annotation As AnnotationUI)
        tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString & ", " & CInt(Annotation.Location.Y).ToString & _
                       "  Size: " & CInt(Annotation.Size.Width).ToString & " x " & CInt(Annotation.Size.Height).ToString
        If Annotation.Rotation <> 0.0F Then
            tsslROI.Text &= ", Angle: " & Annotation.Rotation.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Fires continuously while the ROI is being dragged or resized. Only in AccuracyCheck mode do
    ''' the step-height planes follow it live.
    ''' </summary>
    Private Sub myRegionOfInterest_Change(ByVal sender As Object, ByVal e As System.EventArgs) Handles myRegionOfInterest.Moving, myRegionOfInterest.Resizing
        If mMode = ModeValue.AccuracyCheck Then
            PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location(), myRegionOfInterest.Size()))
        End If
    End Sub

    ''' <summary>
    ''' Runs once the move or resize is complete, so the label and tracking search area update only
    ''' at the end of an edit.
    ''' </summary>
    Private Sub myRegionOfInterest_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles myRegionOfInterest.Moved, myRegionOfInterest.Resized
        UpdateRoiPositionLabel(myRegionOfInterest)

        If myPartTrackingForm IsNot Nothing Then
            If myPartTrackingForm.PartTrackingEnabled() Then
                UpdateSearchArea()
            End If
        End If
    End Sub

#End Region

#Region "Toolbar and commands"

    ''' <summary>
    ''' Raises an event so a listener can show the camera control window for this form.
    ''' </summary>
    Private Sub tsslCameraIris_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsslCameraIris.Click
        RaiseEvent ShowCameraControlWindow(Me)
    End Sub

#End Region

#Region "Phase amplitude"

    ''' <summary>
    ''' Reads the current threshold from the label text after its colon, so "PAT: 12.5" gives 12.5.
    ''' This depends on the "prefix: value" format written at the end of this method.
    ''' </summary>
    Private Sub tsslPhaseAmplitudeThreshold_Click(sender As Object, e As EventArgs) Handles tsslPhaseAmplitudeThreshold.Click
        mPhaseAmplitudeAdjustmentDialog.Threshold = CSng(tsslPhaseAmplitudeThreshold.Text.Split(":"c)(1).Trim())
        mPhaseAmplitudeAdjustmentDialog.AllRegionsOptionEnabled = True


        If mPhaseAmplitudeAdjustmentDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If mPhaseAmplitudeAdjustmentDialog.AllRegions = False Then
                ' The label's Tag is cast to the ROI or group the threshold applies to; a Tag of
                ' any other type makes this cast throw.
                Dim myRoiOrGroup As AnalysisRecipeBase = CType(tsslPhaseAmplitudeThreshold.Tag, AnalysisRecipeBase)
                UpdatePhaseAmplitude(myRoiOrGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)

                ' Applies the same threshold to the item with the same full name inside each
                ' profile acquisition, so all acquisitions stay consistent.
                If mRecipeTool.Recipe.ProfileAcq.Count > 0 Then
                    Select Case myRoiOrGroup.GetType()

                        Case GetType(Group)
                            For Each myAcq In mRecipeTool.Recipe.ProfileAcq
                                Dim myGroup As Group = myAcq.GroupFromFullNameWithinRecipe(myRoiOrGroup.FullNameWithinRecipe)
                                UpdatePhaseAmplitude(myGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)
                            Next

                        Case GetType(ROI)
                            For Each myAcq In mRecipeTool.Recipe.ProfileAcq
                                Dim myRoi As ROI = myAcq.RoiFromFullNameWithinRecipe(myRoiOrGroup.FullNameWithinRecipe)
                                UpdatePhaseAmplitude(myRoi, mPhaseAmplitudeAdjustmentDialog.Threshold)
                            Next
                        ' Types other than Group and ROI get no per-acquisition update.
                        Case Else

                    End Select
                End If
            Else
                ' Gathers ROIs and groups that are direct children of the on-demand recipe and of
                ' each profile acquisition. The exact type comparison leaves out derived types.
                Dim GroupsAndROIs As List(Of AnalysisRecipeBase) = mRecipeTool.Recipe.OnDemand.Children.Where(Function(x) x.GetType() Is GetType(ROI) Or x.GetType() Is GetType(Group)).ToList
                For Each AcquisitionProfile In mRecipeTool.Recipe.ProfileAcq
                    GroupsAndROIs.AddRange(AcquisitionProfile.Children.Where(Function(x) x.GetType() Is GetType(ROI) Or x.GetType() Is GetType(Group)).ToList)
                Next
                For Each GroupOrRoi As AnalysisRecipeBase In GroupsAndROIs
                    UpdatePhaseAmplitude(GroupOrRoi, mPhaseAmplitudeAdjustmentDialog.Threshold)
                Next
            End If
            ' Writes the threshold back with one decimal, which the next click parses again.
            tsslPhaseAmplitudeThreshold.Text = "PAT: " & mPhaseAmplitudeAdjustmentDialog.Threshold.ToString("F1")
        End If
    End Sub

    ''' <summary>
    ''' Accepts only objects whose exact type is ROI or Group. The filter stores the threshold as a
    ''' fraction of mMaxAmplitude, along with the maximum itself.
    ''' </summary>
    Private Sub UpdatePhaseAmplitude(ByVal RoiOrGroup As AnalysisRecipeBase, ByVal AbsoluteThreshold As Single)
        If Not RoiOrGroup.GetType() Is GetType(ROI) And Not RoiOrGroup.GetType() Is GetType(Group) Then
            Throw New Exception("RoiOrGroup argument is neither an Roi or Group object type.")
        End If
        Dim RelativeThreshold As Single
        ' Both values are compared at one decimal place. With mMaxAmplitude 50.04 and a threshold
        ' of 50.0, both read "50.0", so 0.999999 is used instead of the ratio 0.9992.
        If CDec(AbsoluteThreshold.ToString("F1")) = CDec(mMaxAmplitude.ToString("F1")) Then
            'This fixes a rounding error that caused the 2 values to differ by 0.1% but appear to be the same in the CombFringeSearch box 
            RelativeThreshold = 0.999999
        Else
            ' For example, 12.5 / 50 gives 0.25.
            RelativeThreshold = AbsoluteThreshold / mMaxAmplitude
        End If
        Dim amplitudeFilter As PhaseAmplitudeThresholdFilter = RoiOrGroup.LocalDisplacementFilters.Where(Function(x) x.name = GetType(PhaseAmplitudeThresholdFilter).Name).FirstOrDefault
        ' An existing filter is removed when the threshold is under 0.1. A missing filter is
        ' created for a positive threshold. Otherwise the existing filter's Threshold is updated
        ' and its MaxThreshold is left unchanged.
        If AbsoluteThreshold < 0.1 And amplitudeFilter IsNot Nothing Then
            'Remove the filter.
            RoiOrGroup.LocalDisplacementFilters.Remove(amplitudeFilter)
        ElseIf AbsoluteThreshold > 0.0 And amplitudeFilter Is Nothing Then
            'Add the filter.
            Dim filter As New PhaseAmplitudeThresholdFilter() With {
                        .Threshold = RelativeThreshold,
                        .MaxThreshold = mMaxAmplitude
                    }

            ' The new filter is inserted at the head of the ROI or group's displacement filter
            ' list.
            RoiOrGroup.LocalDisplacementFilters.Insert(0, filter)
        Else
            'Else adjust the filter.
            If amplitudeFilter IsNot Nothing Then
                amplitudeFilter.Threshold = RelativeThreshold
            End If
        End If
    End Sub

#End Region

#Region "Edit ROI Dialog"

    ''' <summary>
    ''' Edits only the first selected annotation, and does nothing when none is selected. The
    ''' annotation is converted to a normalized rectangle against the dialog's SizeLimit, with its
    ''' rotation and an angle field only when it can rotate.
    ''' </summary>
    Private Sub tsslROI_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsslROI.Click
        If annvwrImageDisplay.Annotations.SelectedAnnotations.Count = 0 Then
            Return
        End If
        Dim SelectedROI As AnnotationUI = annvwrImageDisplay.Annotations.SelectedAnnotations.Item(0)

        Dim currentROI As NormalizedRectangle
        If SelectedROI.CanRotate() = True Then
            currentROI = New NormalizedRectangle(
                New Rectangle(Point.Round(SelectedROI.Location), Size.Round(SelectedROI.Size)),
                mEditROIdialog.SizeLimit,
                SelectedROI.Rotation
            )
            mEditROIdialog.AngleVisible = True
        Else
            currentROI = New NormalizedRectangle(
                New Rectangle(Point.Round(SelectedROI.Location), Size.Round(SelectedROI.Size)),
                mEditROIdialog.SizeLimit
            )
            mEditROIdialog.AngleVisible = False
        End If
        mEditROIdialog.RegionOfInterest = New NormalizedRectangleWithShape(currentROI, VelmeRel.dotAnnotateExtensions.Utility.AnnotationShape(SelectedROI))

        Dim DialogResult As DialogResult = mEditROIdialog.ShowDialog()
        If DialogResult = Windows.Forms.DialogResult.OK Then
            Dim newROI As NormalizedRectangleWithShape = mEditROIdialog.RegionOfInterest
            If SelectedROI.CanRotate() Then
                SelectedROI.Rotation() = newROI.Angle
            End If

            ' Converts back to pixels with the same SizeLimit used when the dialog was filled, so
            ' an unchanged dialog restores the original geometry up to rounding.
            SelectedROI.Location() = newROI.AbsoluteLocation(mEditROIdialog.SizeLimit)
            SelectedROI.Size() = newROI.AbsoluteSize(mEditROIdialog.SizeLimit)

            ' Uses the same label format as UpdateRoiPositionLabel, but built from the selected
            ' annotation, which need not be myRegionOfInterest.
            tsslROI.Text = "Location: " & CInt(SelectedROI.Location.X).ToString & ", " & CInt(SelectedROI.Location.Y).ToString & _
                           "  Size: " & CInt(SelectedROI.Size.Width).ToString & " x " & CInt(SelectedROI.Size.Height).ToString
            If SelectedROI.Rotation <> 0.0F Then
                tsslROI.Text &= ", Angle: " & SelectedROI.Rotation.ToString()
            End If
        End If
    End Sub

#End Region

#End Region

End Class
