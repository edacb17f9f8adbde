' Handles the camera form's status-strip clicks and report helpers: building a gauge footer
' template, saving the displayed image with annotations burned in as PNG, and opening dialogs for
' lateral resolution, the phase amplitude threshold and exact ROI editing. It also keeps the
' region-of-interest annotation, its status label and the camera driver's ROI or the part
' tracker's search area in step. ROI move and resize events feed UpdateRoiPositionLabel, and the
' mode decides whether the driver or the search area is updated. Threshold changes become a
' fraction of mMaxAmplitude applied through a PhaseAmplitudeThresholdFilter on each affected ROI
' or group. Saving halts the camera and restarts continuous grabbing afterwards, even when the
' save throws.
Imports VelmeRel.Utility.VB
Imports VelmeRel.Engine
Imports Atalasoft.dotImage.Lib
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate
Imports Velmerel.StudioControls
Imports VelmeRel.AtalasoftSupport
Imports System.IO
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.PartTracking
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility
Imports System.Runtime.InteropServices
Imports Atalasoft.Annotate.Layout
Imports Atalasoft.Imaging
Imports VelmeRel.Recipe
Imports Atalasoft.Imaging.Codec


Imports akx_recipe = VelmeRel.Recipe.akx_recipe

Imports VelmeRel.Algorithms.Filters

Partial Public Class frmCamera
	Inherits System.Windows.Forms.Form

#Region " Member Declarations "


#End Region 'Member Declarations

#Region " Reports "
#Region " Surface Graph "


	''' <summary>
	''' Builds the footer as "&lt;Name&gt;" per gauge, plus " (&lt;Name_PwfResult&gt;)" in Pwf mode,
	''' each followed by "\n", which in VB is a backslash and an n, not a newline escape. For gauges
	''' A and B outside Pwf mode this gives "&lt;A&gt;\n&lt;B&gt;\n", trimmed to
	''' "&lt;A&gt;\n&lt;B&gt;". With no gauges the result stays Nothing.
	''' </summary>
	Private Function SurfaceGraphFooterTemplate() As String
		Dim AnalysisGauges As List(Of AnalysisGaugeDefinition) = mRecipeTool.CurrentGauges
		Dim retval As String = Nothing
		For Each gauge As AnalysisGaugeDefinition In AnalysisGauges
			retval &= "<" & gauge.Name & ">"
			If (mRecipeTool.Mode = VelmeRel.AtalasoftSupport.RecipeTool.ModeValue.Pwf) Then
				retval &= " (<" & gauge.Name & "_PwfResult>)"
			End If
			retval &= "\n"
		Next
		If Not String.IsNullOrWhiteSpace(retval) Then
			' Drops the two characters of the trailing "\n" separator; the whitespace test also
			' skips this when no gauge was added.
			retval = retval.Remove(retval.Length - 2, 2)
		End If
		Return retval
	End Function


#End Region 'Surface Graph

	''' <summary>
	''' Offers PNG only; the chosen path must carry the selected filter's extension before
	''' SaveFullFieldImage is called.
	''' </summary>
	Private Sub LaunchSaveFullFieldImageDialog()
		Dim myDialog As New SaveFileDialog
		myDialog.ShowHelp = False
		myDialog.Title = "Save Full Field Image"
		myDialog.OverwritePrompt = True
		myDialog.InitialDirectory = UserConfiguration.Singleton().SaveImagePath
		myDialog.FileName = ""
		Dim filetypes As New List(Of FileType)
		filetypes.Add(New FileType("png", "PNG"))
		myDialog.Filter = FileType.AssembleFileDialogFilter(filetypes)
		If myDialog.ShowDialog = DialogResult.OK Then
			Dim filename As String = myDialog.FileName
			' FilterIndex is one-based, hence the -1. The comparison is case-sensitive against the
			' lowercased extension, so "scan.PNG" gets the error message.
			If Path.GetExtension(filename) <> "." & filetypes(myDialog.FilterIndex - 1).Extension.ToLower() Then
				MessageBox.Show("The file cannot be saved." & vbCr & "Invalid filename specified.", "Save Full Field", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Else
				SaveFullFieldImage(filename)
				' The folder is remembered and persisted only after the save returns; an exception
				' from SaveFullFieldImage leaves the stored path unchanged.
				UserConfiguration.Singleton().SaveImagePath = Path.GetDirectoryName(filename)
				UserConfiguration.Singleton().Save()
			End If
		End If
	End Sub

	''' <summary>
	''' Blank names and non-.png extensions (checked case-insensitively) throw before the camera is
	''' halted, so no restart is needed for them.
	''' </summary>
	Private Sub SaveFullFieldImage(ByVal Filename As String)
		If String.IsNullOrWhiteSpace(Filename) Then Throw New System.Exception("Filename cannot be empty.")
		If System.IO.Path.GetExtension(Filename).ToLower <> ".png" Then Throw New System.Exception("The specified image file format is not currently supported.")
		'halt so that we don't have an image update in the middle of our save
		DriverMgr.singleton().drv_camera().halt()
		Try
		'Burn current image annotations into the Atalasoft Image
		Me.annvwrImageDisplay.Burn(ROISearchAreaLayer, Me.annvwrImageDisplay.Image)
		Me.annvwrImageDisplay.Burn(mRecipeTool.Layer, Me.annvwrImageDisplay.Image)
		If Not Me.TrackedPartsLayer Is Nothing AndAlso Me.TrackedPartsLayer.Items.Count > 0 Then
			Me.annvwrImageDisplay.Burn(Me.TrackedPartsLayer, Me.annvwrImageDisplay.Image)
		End If
		'filename is required
		'try to to save the image
		Dim t As Atalasoft.Imaging.ProgressEventHandler = Nothing

		' A Nothing progress handler is passed, so no progress is reported while encoding.
		Me.annvwrImageDisplay.Image.Save(Filename, New PngEncoder, t)
		Finally
		' Restarts continuous grabbing into the shared Globals image using its pixel memory, row
		' stride and pixel format, so the live feed resumes whether or not the save succeeded.
		DriverMgr.singleton().drv_camera().grabContinuous(Atalasoft.Imaging.Memory.PixelMemory.PixelDataFromPixelMemory(Globals.Singleton.AtalasoftImage1), Globals.Singleton.AtalasoftImage1.RowStride, Globals.Singleton.AtalasoftImage1.PixelFormat)
		End Try
	End Sub

	''' <summary>
	''' Shrinks the ROI to a square on its shorter side and keeps its location, e.g. 120 x 80
	''' becomes 80 x 80. It then repaints and refreshes the status label.
	''' </summary>
	Private Sub SquareROIBounds()

		If (Me.myRegionOfInterest.Size.Width <= Me.myRegionOfInterest.Size.Height) Then
			Me.myRegionOfInterest.Size = New System.Drawing.SizeF(Me.myRegionOfInterest.Size.Width, Me.myRegionOfInterest.Size.Width)
		Else
			Me.myRegionOfInterest.Size = New System.Drawing.SizeF(Me.myRegionOfInterest.Size.Height, Me.myRegionOfInterest.Size.Height)
		End If
		Me.annvwrImageDisplay.Refresh()
		UpdateRoiPositionLabel(myRegionOfInterest)
	End Sub

	Private Sub UpdateSearchArea()
		If Not Me.myPartTrackingForm Is Nothing AndAlso Me.myPartTrackingForm.PartTrackingEnabled Then
			' Only search area 0 is replaced, normalized against the camera resolution and given a
			' Nothing shape.
			Me.myPartTrackingForm.PartTracker.SearchArea(0) = New PartTracker.SearchAreaSettings(New NormalizedRectangleWithShape(New NormalizedRectangle(New RectangleF(Me.myRegionOfInterest.Location, Me.myRegionOfInterest.Size), Me.myCameraResolution), Nothing))
		End If
	End Sub

	''' <summary>
	''' CInt rounds each coordinate, so location (10.6, 4.2) and size 50 x 40 read "Location: 11, 4
	''' Size: 50 x 40". The angle is appended only when non-zero.
	''' </summary>
	Private Sub UpdateRoiPositionLabel(Annotation As AnnotationUI)
		tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString() & ", " & CInt(Annotation.Location.Y).ToString() & "  Size: " & CInt(Annotation.Size.Width).ToString() & " x " & CInt(Annotation.Size.Height).ToString()
		If Annotation.Rotation <> 0 Then tsslROI.Text &= ", Angle: " & Annotation.Rotation.ToString()
	End Sub

	''' <summary>
	''' Runs repeatedly while dragging, so the step-height planes follow the ROI live, but only in
	''' fringe-value calibration and accuracy-check modes.
	''' </summary>
	Private Sub myRegionOfInterest_Change(sender As Object, e As System.EventArgs) Handles myRegionOfInterest.Resizing, myRegionOfInterest.Moving
		Select Case Me.mMode
			Case ModeValue.CalibrateFringeValue, ModeValue.AccuracyCheck
				PositionStepHeightPlanes(New RectangleF(myRegionOfInterest.Location, myRegionOfInterest.Size))
			Case Else
				'nothing to do
		End Select
	End Sub

	''' <summary>
	''' Runs once a move or resize finishes, committing the new rectangle.
	''' </summary>
	Private Sub myRegionOfInterest_Changed(sender As Object, e As System.EventArgs) Handles myRegionOfInterest.Resized, myRegionOfInterest.Moved
		UpdateRoiPositionLabel(myRegionOfInterest)

		' The mode is tested as a number: any non-zero value takes this branch, while zero updates
		' the part-tracking search area instead.
		If mMode Then
			Select Case mMode
				Case ModeValue.CalibrateFringeValue, ModeValue.AccuracyCheck
					Me.calFringeValueRectangle = New RectangleF(Me.myRegionOfInterest.Location, Me.myRegionOfInterest.Size)
				Case ModeValue.CalibrateDAQFringeHeight
					Me.calDAQFringeHeightRectangle = New RectangleF(Me.myRegionOfInterest.Location, Me.myRegionOfInterest.Size)
			End Select
			' The rectangle is normalized against the camera resolution and sent as a one-element
			' list, replacing the driver's region of interest.
			Dim roi As New NormalizedRectangleWithShape(New NormalizedRectangle(New RectangleF(Me.myRegionOfInterest.Location, Me.myRegionOfInterest.Size), Me.myCameraResolution))
			Dim roiList As New NormalizedRectangleWithShapeList(False)

			roiList.Add(roi)
			DriverMgr.singleton.drv_camera().RegionOfInterest = roiList
		Else
			If Not Me.myPartTrackingForm Is Nothing AndAlso Me.myPartTrackingForm.PartTrackingEnabled Then
				UpdateSearchArea()
			End If
		End If
	End Sub

	''' <summary>
	''' Chooses the size suggested to the lateral resolution dialog. First choice is a single
	''' selected recipe ROI or an annotation named "search area" in any case. Otherwise it falls
	''' back to the first OnDemand ROI, then to the part-tracking model size.
	''' </summary>
	Private Sub tsslLateralResolution_Click(sender As Object, e As EventArgs)
		Dim SuggestedSizeDescription As String
		Dim SuggestedSize As Size

		Select Case (Me.mAnnotationController.SelectedAnnotations.Count)
			Case 0
			Case 1
				Dim SelectedAnnotation As AnnotationUI = Me.mAnnotationController.SelectedAnnotations(0)
				If SelectedAnnotation.ParentLayer Is mRecipeTool.Layer Then
					Dim selectedRoi As ROI = mRecipeTool.Recipe.OnDemand.RoiFromFullNameWithinRecipe(SelectedAnnotation.Name)
					If Not selectedRoi Is Nothing Then
						SuggestedSize = New Size(SelectedAnnotation.Size.Width, SelectedAnnotation.Size.Height)
						SuggestedSizeDescription = "Roi '" & selectedRoi.Name & "'"
					End If
				ElseIf SelectedAnnotation.Name.ToLower() = "search area" Then
					SuggestedSize = Size.Round(SelectedAnnotation.Size)
					SuggestedSizeDescription = "Part Tracking Search Area"
				End If
			Case Else
		End Select

		If SuggestedSizeDescription Is Nothing Then
			Dim rois As AnalysisRecipeBaseCollection = mRecipeTool.Recipe.OnDemand.Children
			' Only children whose exact type is ROI match, because the test compares GetType with
			' Is.
			Dim firstRoi As ROI = ((From x In rois Where x.GetType Is GetType(ROI)))(0)
			If Not firstRoi Is Nothing Then
				Dim annotation As AnnotationUI = Utility.GetAnnotation(firstRoi.FullNameWithinRecipe, mRecipeTool.Layer)
				SuggestedSize = New Size(annotation.Size.Width, annotation.Size.Height)
				SuggestedSizeDescription = "Roi '" & firstRoi.Name & "'"
			ElseIf Not Me.myPartTrackingForm Is Nothing AndAlso Me.myPartTrackingForm.PartTrackingEnabled Then
				SuggestedSizeDescription = "Part Tracking Model"
				SuggestedSize = Size.Round(Me.myPartTrackingForm.PartTracker.ModelSize(0))
			End If
		End If

		' When no source was found, the description stays Nothing and the size stays empty; both
		' are passed to the dialog as is.
		LateralResolutionDialog.SuggestedSizeDescription = SuggestedSizeDescription
		LateralResolutionDialog.SuggestedSize = SuggestedSize

		If LateralResolutionDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
			' On OK the choice is shown and stored in UserConfiguration, and disabling stores
			' Nothing. Cancel changes nothing.
			If LateralResolutionDialog.LresEnabled Then
				Dim lres As frmLateralResolution.LateralResolution = LateralResolutionDialog.LRes
				tsslLateralResolution.Text = "Lateral Resolution: " & lres.ToString
				UserConfiguration.Singleton.LateralResolution = lres
			Else
				tsslLateralResolution.Text = "Lateral Resolution: Unspecified"
				UserConfiguration.Singleton.LateralResolution = Nothing
			End If
		End If

	End Sub

	Private Sub tsslCameraIris_Click(sender As Object, e As EventArgs) Handles tsslCameraIris.Click
		' Passes this form to subscribers; what the event opens depends on its handlers.
		RaiseEvent ShowCameraControlWindow(Me)
	End Sub

	Private Sub tsslPhaseAmplitudeThreshold_Click(sender As Object, e As EventArgs) Handles tsslPhaseAmplitudeThreshold.Click
		'AccuracyCheck and Standard modes are exclusive. The lblPhaseAmplitude text box is used for both camera screen modes which is exc
		' When in Accuracy Check, display the PAT for standard modes is not changed, and the Accuracy Check PAT adjust dialogue is displayed.
		' When in standard mode, display and allow o adjustment of the PAT for current selected node or group.
		mPhaseAmplitudeAdjustmentDialog.Threshold = CSng(tsslPhaseAmplitudeThreshold.Text.Split(":")(1).Trim)
		Select Case Me.mMode
			' In these modes only AccuracyCheckRoiPAT is set; the all-regions option is cleared
			' and disabled.
			Case ModeValue.AccuracyCheck, ModeValue.CalibrateFringeValue
				mPhaseAmplitudeAdjustmentDialog.AllRegions = False
				mPhaseAmplitudeAdjustmentDialog.AllRegionsOptionEnabled = False
				If mPhaseAmplitudeAdjustmentDialog.ShowDialog = DialogResult.OK Then
					Me.AccuracyCheckRoiPAT = mPhaseAmplitudeAdjustmentDialog.Threshold
				Else
					Exit Sub
				End If
			Case ModeValue.Standard
				mPhaseAmplitudeAdjustmentDialog.AllRegionsOptionEnabled = True
				If mPhaseAmplitudeAdjustmentDialog.ShowDialog = DialogResult.OK Then
					If Not mPhaseAmplitudeAdjustmentDialog.AllRegions Then
						'If a group or Roi is selected, adjust the PAT for that node
						Dim RoiOrGroup As AnalysisRecipeBase = DirectCast(tsslPhaseAmplitudeThreshold.Tag, AnalysisRecipeBase)
						UpdatePhaseAmplitude(RoiOrGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)
						' Nodes with the same full name in every profile acquisition recipe
						' receive the same threshold.
						If mRecipeTool.Recipe.ProfileAcq.Count > 0 Then
							If RoiOrGroup.GetType Is GetType(Group) Then
								For Each pa As AnalysisRecipe In mRecipeTool.Recipe.ProfileAcq
									Dim equivalentProfileAcqGroup As Group = pa.GroupFromFullNameWithinRecipe(RoiOrGroup.FullNameWithinRecipe)
									UpdatePhaseAmplitude(equivalentProfileAcqGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)
								Next
							ElseIf RoiOrGroup.GetType Is GetType(ROI) Then
								For Each pa As AnalysisRecipe In mRecipeTool.Recipe.ProfileAcq
									Dim equivalentProfileAcqGroup As ROI = pa.RoiFromFullNameWithinRecipe(RoiOrGroup.FullNameWithinRecipe)
									UpdatePhaseAmplitude(equivalentProfileAcqGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)
								Next
							End If
						End If
					Else
						'If "All Regions" is checked, adjust the PAT for all ROI and All groups
						Dim rois As AnalysisRecipeBaseCollection = mRecipeTool.Recipe.OnDemand.Children
						' Only direct children whose exact type is ROI or Group are collected;
						' other node types are left alone.
						Dim roisAndGrps As List(Of AnalysisRecipeBase) = (From x In rois Where x.GetType Is GetType(ROI) Or x.GetType Is GetType(Group)).ToList
						'Get a list of each ROIs and Groups inclusive of all Profile Acquisitions (preview, auto-alignment, on demand and calibration
						'By doing so, only unique ROIs and Groups will be modified.
						For Each profileAcquisition As AnalysisRecipe In mRecipeTool.Recipe.ProfileAcq
							roisAndGrps.AddRange((From x In profileAcquisition.Children Where x.GetType Is GetType(ROI) Or x.GetType Is GetType(Group)).ToList)
						Next
						For Each RoiOrGroup As AnalysisRecipeBase In roisAndGrps
							UpdatePhaseAmplitude(RoiOrGroup, mPhaseAmplitudeAdjustmentDialog.Threshold)
						Next
					End If
				Else
					Exit Sub
				End If
		End Select
		' Reached only after OK or in modes not listed above, which skip the dialog and rewrite
		' the label with the dialog's current value to one decimal.
		tsslPhaseAmplitudeThreshold.Text = "PAT: " & mPhaseAmplitudeAdjustmentDialog.Threshold.ToString("F1")
	End Sub

	''' <summary>
	''' Converts the absolute threshold into a fraction of mMaxAmplitude; with a maximum of 34.0, a
	''' value of 17.0 gives 0.5. A value equal to the maximum at one decimal gives 0.999999 instead
	''' of 1.
	''' </summary>
	Private Sub UpdatePhaseAmplitude(RoiOrGroup As AnalysisRecipeBase, AbsoluteThreshold As Single)
		If RoiOrGroup.GetType IsNot GetType(ROI) And RoiOrGroup.GetType IsNot GetType(Group) Then Throw New Exception("RoiOrGroup argument is neither an Roi or Group object type.")

		Dim PercentageThreshold As Single
		'34.0 is converted to 0.9999 when PAT is set at high range
		If CDec(AbsoluteThreshold.ToString("F1")) = CDec(mMaxAmplitude.ToString("F1")) Then
			PercentageThreshold = 0.999999
		Else
			PercentageThreshold = AbsoluteThreshold / mMaxAmplitude
		End If

		' The existing filter is found by its Name string, taking the first match or Nothing.
		Dim PATfilter As PhaseAmplitudeThresholdFilter = DirectCast((From x As IFilter In RoiOrGroup.LocalPhaseFilters Where x.Name = "PhaseAmplitudeThresholdFilter").FirstOrDefault, PhaseAmplitudeThresholdFilter)

		' Below 0.1 an existing filter is removed. Any positive value with no filter inserts one
		' at the head of the list, so 0.05 with no filter still adds one. Otherwise only the
		' threshold of the existing filter changes.
		If AbsoluteThreshold < 0.1 And PATfilter IsNot Nothing Then
			RoiOrGroup.LocalPhaseFilters.Remove(PATfilter)
		ElseIf AbsoluteThreshold > 0.0 And PATfilter Is Nothing Then
			RoiOrGroup.LocalPhaseFilters.Insert(0, New PhaseAmplitudeThresholdFilter With {.Threshold = PercentageThreshold, .MaxThreshold = mMaxAmplitude})
		ElseIf PATfilter IsNot Nothing Then
			PATfilter.Threshold = PercentageThreshold
		End If


	End Sub

	''' <summary>
	''' Edits the first selected annotation in the ROI dialog; with nothing selected it returns at
	''' once.
	''' </summary>
	Private Sub tsslROI_Click(sender As Object, e As EventArgs) Handles tsslROI.Click
		' Determine whether the selected Annotation should be rotated or translated
		' When Annotation.CanRotate is True, configures the EditROIdialog to accept a Rotated region of interest.

		If Me.annvwrImageDisplay.Annotations.SelectedAnnotations.Count = 0 Then
			Return
		End If
		Dim Annotation As AnnotationUI = Me.annvwrImageDisplay.Annotations.SelectedAnnotations(0)

		Dim NormalizedRegionOfInterest As NormalizedRectangle
		If Annotation.CanRotate Then
			' Location and size are rounded to integers and normalized against the dialog's
			' SizeLimit; the angle is included only for rotatable annotations.
			NormalizedRegionOfInterest = New NormalizedRectangle(New System.Drawing.Rectangle(Point.Round(Annotation.Location), Size.Round(Annotation.Size)), mEditROIdialog.SizeLimit, Annotation.Rotation)
			mEditROIdialog.AngleVisible = True
		Else
			NormalizedRegionOfInterest = New NormalizedRectangle(New System.Drawing.Rectangle(Point.Round(Annotation.Location), Size.Round(Annotation.Size)), mEditROIdialog.SizeLimit)
			mEditROIdialog.AngleVisible = False
		End If
		mEditROIdialog.RegionOfInterest = New NormalizedRectangleWithShape(NormalizedRegionOfInterest, Utility.AnnotationShape(Annotation))
		If mEditROIdialog.ShowDialog = DialogResult.OK Then
			Dim stdROI As NormalizedRectangleWithShape = mEditROIdialog.RegionOfInterest
			' The result is converted back to absolute coordinates with the same SizeLimit.
			' Rotation is applied only when the annotation can rotate.
			If Annotation.CanRotate Then Annotation.Rotation = stdROI.Angle
			Annotation.Location = stdROI.AbsoluteLocation(mEditROIdialog.SizeLimit)
			Annotation.Size = stdROI.AbsoluteSize(mEditROIdialog.SizeLimit)
			Select Case mMode
				Case ModeValue.CalibrateFringeValue, ModeValue.AccuracyCheck
					PositionStepHeightPlanes(New RectangleF(Annotation.Location, Annotation.Size))
				Case Else
					'Camera is in standard mode
			End Select
			' The label is rebuilt in the same format as UpdateRoiPositionLabel, for the edited
			' annotation.
			tsslROI.Text = "Location: " & CInt(Annotation.Location.X).ToString() & ", " & CInt(Annotation.Location.Y).ToString() & "  Size: " & CInt(Annotation.Size.Width).ToString() & " x " & CInt(Annotation.Size.Height).ToString()
			If Annotation.Rotation <> 0 Then tsslROI.Text &= ", Angle: " & Annotation.Rotation.ToString()
		End If
	End Sub

#End Region 'Reports

#Region " Properties "

#End Region 'Properties

End Class
