' Handles display and part-tracking events for the DFP camera window and loads the volumetric Z
' calibration that the surface measurement relies on. The middle-button pan is split across
' MouseDown, MouseMove and MouseUp, which share mMouseDownLocation and mInitialScrollPosition; a
' location of (-1,-1) means no pan is in progress. Result windows closing, and output writers
' finishing a save, both work through the ResultWindow and OutputWriters dictionaries.
' LoadDfpZcalibration reads a settings file and a numbered set of coefficient files, checks them
' against the camera, and writes lens f-stops and lateral resolution into the global and user
' configuration as side effects.
#Region "Commons and Imports"
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Recipe
Imports VelmeRel.DFP
Imports VelmeRel.Engine
Imports VelmeRel.PartTracking
Imports VelmeRel.dotAnnotateExtensions.AkroRectangleAnnotation
Imports Velmerel.StudioControls
Imports VelmeRel.Utility.units

#End Region

Partial Public Class frmDFPCamera
  Inherits System.Windows.Forms.Form

#Region "Enums"
#End Region

#Region "Constants"
#End Region

#Region "Properties"

#End Region

#Region "Events"
  ''' <summary>
  ''' Seeds the dialog with the last used folder and filename template and stores the edited values
  ''' back only when the user confirms with OK.
  ''' </summary>
  Private Sub myPartTrackingForm_SaveTrackedParts(sender As Object, Results As List(Of ModelFinderSearchResult), CurrentTabIndex As Integer)
    Dim Form As New SaveTrackedPartsDialog
    Form.DestinationFolder = UserConfiguration.Singleton.LastSaveTrackedPartsDestinationFolder
    Form.FilenameTemplate = UserConfiguration.Singleton.LastSaveTrackedPartsFilenameTemplate
    Form.Results = Results
    Form.ActiveResultsIndex = CurrentTabIndex
    If Form.ShowDialog() = DialogResult.OK Then
      UserConfiguration.Singleton.LastSaveTrackedPartsDestinationFolder = Form.DestinationFolder
      UserConfiguration.Singleton.LastSaveTrackedPartsFilenameTemplate = Form.FilenameTemplate
    End If
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Redraws the model outline only while it exists and is shown in the ROI layer, sizing it from
  ''' the first model.
  ''' </summary>
  Private Sub myPartTrackingForm_SyntheticModelShapeChanged(sender As Object, Shape As PartTracker.ShapeValue)
    If Me.annModelOutline IsNot Nothing Then
      If ROISearchAreaLayer.Items.Contains(Me.annModelOutline) Then
        ShowModelOutline(Shape, myPartTrackingForm.PartTracker.ModelSize(0))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Sets the assign menu caption from the tracker state when the menu opens. With several models,
  ''' or a model type not listed, the previous caption is kept.
  ''' </summary>
  Private Sub tsmiPartTracking_DropDownOpening(sender As Object, e As EventArgs)
    Dim ModelCount As Int32 = myPartTrackingForm.PartTracker.ModelCount

    If ModelCount = 0 AndAlso myPartTrackingForm.Mode = 1 Then
      tsmiAssignModel.Text = "Assign Image Model..."
    ElseIf ModelCount = 1 Then
      Dim ModelType = myPartTrackingForm.PartTracker.ModelType(0)
      Select Case ModelType
        ' Type codes 8 and 16 map to an ellipse, 32 and 64 to a rectangle, and 4 to an image
        ' model.
        Case 8, 16
          tsmiAssignModel.Text = "Assign Ellipse Model..."
        Case 32, 64
          tsmiAssignModel.Text = "Assign Rectangle Model..."
        Case 4
          tsmiAssignModel.Text = "Assign Image Model..."
      End Select
    End If
  End Sub

  ''' <summary>
  ''' The rectangle comes from the tracker's first search area converted to camera pixels, not from
  ''' the Bounds argument.
  ''' </summary>
  Private Sub myPartTrackingForm_SearchAreaChanged(sender As Object, Bounds As NormalizedRectangleWithShape)
    If myPartTrackingForm.PartTrackingEnabled = True Then
      Dim Rect = myPartTrackingForm.PartTracker.SearchAreaBounds(0).AbsoluteRectangle(myCameraResolution)

      ' The region is shrunk to 1x1 so the new location is applied while it is minimal, and the
      ' real size is set afterwards.
      myRegionOfInterest.Size = New SizeF(1, 1)
      myRegionOfInterest.Location = Rect.Location
      myRegionOfInterest.Size = Rect.Size

      tsslROI.Text = "Location: " & CInt(myRegionOfInterest.Location.X).ToString & ", " & CInt(myRegionOfInterest.Location.Y).ToString & "  Size: " & CInt(myRegionOfInterest.Size.Width).ToString & " x " & CInt(myRegionOfInterest.Size.Height).ToString
    End If
  End Sub

  Private Sub annvwrImageDisplay_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles annvwrImageDisplay.MouseDown
    If Me.Focused = False Then
      Me.Focus()
    End If
    If e.Button = Windows.Forms.MouseButtons.Middle Then
      ' Panning starts only when at least one scroll bar is visible; otherwise the sentinel stays
      ' at (-1,-1) and MouseMove does nothing.
      If annvwrImageDisplay.HorizontalScrollbarVisible = False And
          annvwrImageDisplay.VerticalScrollbarVisible = False Then
        Exit Sub
      End If
      annvwrImageDisplay.Cursor = Cursors.Hand
      mMouseDownLocation = New Point(e.X, e.Y)
      mInitialScrollPosition = annvwrImageDisplay.ScrollPosition
    End If
  End Sub

  Private Sub wvrDisplay_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles annvwrImageDisplay.MouseUp
    If e.Button = Windows.Forms.MouseButtons.Middle Then
      annvwrImageDisplay.Cursor = Cursors.Default
      ' Resets the sentinel so MouseMove stops panning.
      mMouseDownLocation = New Point(-1, -1)
    End If
  End Sub

  Private Sub annvwrImageDisplay_MouseMove(sender As Object, e As Windows.Forms.MouseEventArgs) Handles annvwrImageDisplay.MouseMove

    If mMouseDownLocation.X > -1 And mMouseDownLocation.Y > -1 Then

      ' The new position is the start position plus the mouse travel, e.g. start (-100,-50) and a
      ' 150 px drag right gives X = 50. Positive values are clamped to 0 below, so that drag stops
      ' at X = 0, the left edge.
      Dim NewScrollPosition = New Point(mInitialScrollPosition.X + (e.X - mMouseDownLocation.X),
                                        mInitialScrollPosition.Y + (e.Y - mMouseDownLocation.Y))
      If NewScrollPosition.X > 0 Then
        NewScrollPosition.X = 0
      End If
      If NewScrollPosition.Y > 0 Then
        NewScrollPosition.Y = 0
      End If

      Me.annvwrImageDisplay.ScrollPosition = NewScrollPosition
      annvwrImageDisplay.Cursor = Cursors.Hand
    End If
  End Sub

  Private Sub annvwrImageDisplay_ZoomChanged(sender As Object, e As EventArgs) Handles annvwrImageDisplay.ZoomChanged
    ' A zoom of 0.5 shows as "Zoom: 50%".
    tsslZoom.Text = "Zoom: " & CInt(annvwrImageDisplay.Zoom * 100.0).ToString & "%"
  End Sub

  Private Sub mAnnotationController_SelectionChanged(sender As Object, e As EventArgs)
    ' Status fields are updated only while the recipe tool is hidden.
    If mRecipeTool.Visible = False Then
      Select Case mAnnotationController.SelectedAnnotations.Count
        Case 1
          ' Exactly one selection shows its location, size and any rotation plus the
          ' accuracy-check PAT to one decimal place. No selection or several selections show "n/a"
          ' and clear the PAT tag.
          Dim myAnnotation = mAnnotationController.SelectedAnnotations(0)
          tsslROI.Enabled = True
          tsslROI.Text = "Location: " & CInt(myAnnotation.Location.X).ToString & ", " & CInt(myAnnotation.Location.Y).ToString & "  Size: " & CInt(myAnnotation.Size.Width).ToString & " x " & CInt(myAnnotation.Size.Height).ToString
          If myAnnotation.Rotation <> 0 Then
            tsslROI.Text &= ", Angle: " & myAnnotation.Rotation.ToString
          End If
          Dim patValue = AccuracyCheckRoiPAT
          tsslPhaseAmplitudeThreshold.Enabled = True
          tsslPhaseAmplitudeThreshold.Text = "PAT: " & patValue.ToString("F1")
        Case Else
          tsslROI.Enabled = False
          tsslROI.Text = "Layout: n/a"
          tsslPhaseAmplitudeThreshold.Enabled = False
          tsslPhaseAmplitudeThreshold.Text = "PAT: n/a"
          tsslPhaseAmplitudeThreshold.Tag = Nothing
      End Select
    End If
  End Sub

  Private Sub myZoomTool_MenuOpening(sender As Object)
    If mRecipeExtentsZoomTarget IsNot Nothing Then
      ' The region-extents target is enabled only when the recipe tool has at least one annotation
      ' region.
      mRecipeExtentsZoomTarget.Enabled = (0 <> mRecipeTool.AnnotationRegions().Count)
    End If
  End Sub

  Private Sub myZoomTool_WindowReset(sender As Object)
    ' Fits the client area to the full image plus the status strip, so an image must be loaded;
    ' CenterMe is raised afterwards so the owner can reposition the resized window.
    ClientSize = New Size(annvwrImageDisplay.Image.Width, annvwrImageDisplay.Image.Height + StatusStrip1.Height)
    RaiseEvent CenterMe(Me)
  End Sub

  Private Sub myZoomTool_ZoomToTarget(sender As Object, TargetName As String)
    ' Target names must match the menu captions exactly; any other name is ignored.
    Select Case TargetName
      Case "Search Area"
        myZoomTool.ZoomToRectangle(myPartTrackingForm.PartTracker.SearchArea(0).Bounds.AbsoluteRectangle(myCameraResolution))
      Case "Region Extents"
        myZoomTool.ZoomToRectangle(VelmeRel.dotAnnotateExtensions.Utility.Extents(mRecipeTool.AnnotationRegions()))
      Case Else
    End Select
  End Sub

  Private Sub myZoomTool_SizeWindowToTarget(sender As Object, TargetName As String)
    Select Case TargetName
      Case "Search Area"
        myZoomTool.SizeWindowToRectangle(myPartTrackingForm.PartTracker.SearchArea(0).Bounds.AbsoluteRectangle(myCameraResolution))
      Case Else
    End Select
  End Sub

  ''' <summary>
  ''' Load the current volumetric Z calibration from disk, if one exists
  ''' </summary>
  ''' <returns>The volumetric calibration information stored on disk</returns>
  Public Shared Function LoadDfpZcalibration() As VolumetricCalibration

    ' Returns Nothing when no settings file exists. Every other problem throws
    ' CorruptDfpZcalibrationException, so callers can tell "not calibrated" apart from
    ' "calibration unusable".
    Dim CalibrationData As VolumetricCalibration
    Dim CalibrationMetaDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
                                            & "\Velmerel\DFP Surface Measurement\calibration_settings.txt"
    Dim CoefficientPathTemplate As String
    Dim CalibrationMetaDataLines As String()
    Dim CalibrationMetaData As List(Of String)

    Dim OrderTag As Integer
    Dim KeywordIndex As Integer

    Dim CoefficientFiles As List(Of String)

    Dim CameraPixelSize As Size
    Dim CalibrationPixelSize As Size

    Dim Displacements() As Displacement

    If Not File.Exists(CalibrationMetaDataPath) Then
      Return Nothing
    End If

    CalibrationMetaDataLines = File.ReadAllLines(CalibrationMetaDataPath)
    CalibrationMetaData = CalibrationMetaDataLines.ToList

    ' The order keyword is the first line that starts with "#" and contains "order" in any case.
    ' The line after it must hold the order as an integer.
    KeywordIndex = CalibrationMetaData.FindIndex(
      Function(x) As Boolean
        Return (x.StartsWith("#") And x.ToLower.Contains("order"))
      End Function)

    If KeywordIndex < 0 Then
      Throw New CorruptDfpZcalibrationException("Corrupt 'calibration_settings.txt'")
    End If

    If KeywordIndex + 1 >= CalibrationMetaDataLines.Length OrElse Int32.TryParse(CalibrationMetaDataLines(KeywordIndex + 1), OrderTag) = False Then
      Throw New CorruptDfpZcalibrationException("Corrupt 'calibration_settings.txt'")
    End If

    ' Only files with a digit directly before the extension are kept. The count check below uses
    ' this list, while the loop opens coefficients0 to coefficientsN by exact name.
    CoefficientFiles = Directory.EnumerateFiles(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                                                "\Velmerel\DFP Surface Measurement",
                                                "coefficients?.akx_disp", SearchOption.TopDirectoryOnly).ToList().
      Where(Function(x) Regex.IsMatch(x.ToLower, "\d\.akx_disp$")).
      ToList

    ' The internal license accepts orders 2 to 5; otherwise only order 2 is accepted.
    If VelmeRel.License.LicenseCheck.VelmeRel_Internal_License Then
      If OrderTag < 2 Or OrderTag > 5 Then
        Throw New CorruptDfpZcalibrationException("Corrupt 'calibration_settings.txt'")
      End If
    Else
      If OrderTag <> 2 Then
        Throw New CorruptDfpZcalibrationException("Corrupt 'calibration_settings.txt'")
      End If
    End If
    ' An order of N needs N+1 files, e.g. order 2 needs coefficients0, 1 and 2.
    If CoefficientFiles.Count <> OrderTag + 1 Then
      Throw New CorruptDfpZcalibrationException("Unexpected number of files.'")
    End If

    ' Now we have found the calibration settings. Check the Coefficient files.
    ' First make sure we have files with the correct pixel dimensions
    CameraPixelSize = DriverMgr.singleton.drv_camera.resolution
    CoefficientPathTemplate = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
                                            & "\Velmerel\DFP Surface Measurement\coefficients{0}.akx_disp"
    ' ReDim with upper bound OrderTag gives OrderTag+1 slots, one per coefficient file.
    ReDim Displacements(OrderTag)
    For i = 0 To OrderTag
      Dim FullPath = String.Format(CoefficientPathTemplate, i)
      If File.Exists(FullPath) Then
        Try
          Dim AkxDisp = New akx_disp(FullPath)
          Displacements(i) = AkxDisp.disp
        Catch ex As Exception
          Throw New CorruptDfpZcalibrationException("Error loading calibration file '" & FullPath & "'")
        End Try
      Else
        LogFile.error("DFPCalibration", "Missing calibration file '" & FullPath & "'")
        Throw New CorruptDfpZcalibrationException("Missing calibration file '" & FullPath & "'")
      End If

      ' The first file sets the reference pixel size, which must equal the camera resolution.
      ' Later files must match it.
      If i = 0 Then
        CalibrationPixelSize = Displacements(0).size
        If CalibrationPixelSize <> CameraPixelSize Then
          Throw New CorruptDfpZcalibrationException("Calibration pixel size ( " & CalibrationPixelSize.ToString &
                                                    " does not match current camera resolution (" &
                                                    CameraPixelSize.ToString & ")")
        End If
        ' The f-stops are written to Globals as soon as file 0 loads, before the remaining files
        ' are checked, so a later failure still leaves them updated.
        Globals.Singleton.DfpZCalibrationCameraLensFStop =
          CSng(Displacements(0).metadata(AcquisitionInfo.PropertyName.CameraLensIris).val)
        Globals.Singleton.DfpZCalibrationProjectorLensFStop =
          CSng(Displacements(0).metadata(AcquisitionInfo.PropertyName.DfpProjectorLensIris).val)
      Else
        If CalibrationPixelSize <> Displacements(i).size Then
          LogFile.error("DFPCalibration", "Pixel size mismatch between calibration files.")
          Throw New CorruptDfpZcalibrationException("Pixel size mismatch between calibration coefficient files")
        End If
      End If
    Next

    ' OK, load it. Unless there is an error in the akx_disp files, this should be successful
    CalibrationData = New VolumetricCalibration
    ' Any failure in this block, including the ones thrown inside it, is logged and replaced by a
    ' single generic calibration exception.
    Try
      CalibrationData.coefficients = Displacements
      Dim Resolution = CalibrationData.coefficients(0).lres

      If Resolution Is Nothing Then
        Throw New CorruptDfpZcalibrationException("Missing LRes")
      End If

      Select Case Resolution.unit
        Case length.millimeter, length.inch
          ' Full field width equals pixel count times per-pixel resolution, e.g. 2048 px at 0.01
          ' mm gives 20.48 mm; only millimetre or inch units are accepted.
          Dim LRes = New frmLateralResolution.LateralResolution(CameraPixelSize.Width, New VelmeRel.Utility.Single_w_length(CameraPixelSize.Width * Resolution.val.Width, Resolution.unit))
          UserConfiguration.Singleton.LateralResolution = LRes
        Case Else
          Throw New CorruptDfpZcalibrationException("Invalid LRes")
      End Select

    Catch ex As Exception
      LogFile.error("DFPCalibration", "Error occurred loading the DFP calibration information.")
      LogFile.error("DFPCalibration", ex.Message)
      LogFile.error("DFPCalibration", ex.StackTrace)
      Throw New CorruptDfpZcalibrationException("Error calculating VolumetricCalibration")
    End Try

    Return CalibrationData
  End Function

  Private Sub OpenAccuracyCheckContextMenuItem_Click(sender As Object, e As EventArgs)
    OpenAccuracyCheck()
  End Sub

  Private Sub annvwrImageDisplay_KeyUp(sender As Object, e As KeyEventArgs) Handles annvwrImageDisplay.KeyUp
    ' Ctrl+= doubles the zoom and Ctrl+- halves it. Because the checks run before the change, zoom
    ' moves between 0.125 and 32 in powers of two from the starting value.
    If e.Control = True And e.KeyCode = Keys.Oemplus Then
      'Zoom Up
      If annvwrImageDisplay.Zoom < 32 Then
        Console.WriteLine("Before Zoom In: " & annvwrImageDisplay.ScrollPosition.ToString)
        Dim myScrollPosition As Point = annvwrImageDisplay.ScrollPosition
        Console.WriteLine("myScrollPosition: " & myScrollPosition.ToString)
        annvwrImageDisplay.Zoom *= 2
        If annvwrImageDisplay.ScrollSize.Width > annvwrImageDisplay.Width Or annvwrImageDisplay.ScrollSize.Height > annvwrImageDisplay.Height Then
          ' Runs only when the content is larger than the viewer. It uses the position as read
          ' after the zoom change: X*2 minus half the viewer width, e.g. -100 with an 800 px
          ' viewer gives -600.
          annvwrImageDisplay.ScrollPosition = New Point(((annvwrImageDisplay.ScrollPosition.X * 2) - (annvwrImageDisplay.Width / 2)), (annvwrImageDisplay.ScrollPosition.Y * 2) - (annvwrImageDisplay.Height / 2))
        End If
        Console.WriteLine("After Zoom In: " & annvwrImageDisplay.ScrollPosition.ToString)
      End If
    ElseIf e.Control = True And e.KeyCode = Keys.OemMinus Then
      'Zoom Down
      If annvwrImageDisplay.Zoom > 0.125 Then
        Console.WriteLine("Before Zoom Out: " & annvwrImageDisplay.ScrollPosition.ToString)
        Dim myScrollPosition As Point = annvwrImageDisplay.ScrollPosition
        Console.WriteLine("myScrollPosition: " & myScrollPosition.ToString)
        annvwrImageDisplay.Zoom /= 2
        If annvwrImageDisplay.ScrollSize.Width > annvwrImageDisplay.Width Or annvwrImageDisplay.ScrollSize.Height > annvwrImageDisplay.Height Then
          ' Uses the position saved before the zoom change: (X + half width)/2, e.g. -600 with an
          ' 800 px viewer gives -100.
          annvwrImageDisplay.ScrollPosition = New Point((myScrollPosition.X + (annvwrImageDisplay.Width / 2)) / 2, (myScrollPosition.Y + (annvwrImageDisplay.Height / 2)) / 2)
        End If
        Console.WriteLine("After Zoom Out: " & annvwrImageDisplay.ScrollPosition.ToString)
      End If
    End If
  End Sub

  Private Sub myDAQResult_FormClosing(sender As Object, e As FormClosingEventArgs)
    Dim myForm = CType(sender, frmMultiROIDIsplay)
    Dim key As Guid

    ' Unloads recipe data and detaches handlers so the closed form is no longer referenced from
    ' here.
    myForm.Recipe.UnloadData(False) ' Clear references to recipe data
    RemoveHandler myForm.FormClosing, AddressOf myDAQResult_FormClosing
    RemoveHandler myForm.OpenDisplacementInSurfaceAnalysis, AddressOf myDAQResult_OpenDisplacementInSurfaceAnalysis

    ' Check that the Display is not an Output form, If it is, cancel the filewriter;
    key = (From s In ResultWindow Where s.Value Is myForm).FirstOrDefault.Key
    If key.Equals(Guid.Empty) = False Then
      ResultWindow.Remove(key)
    End If

    ' A missing entry yields a Nothing key; otherwise the writer bound to this form is cancelled
    ' and removed, so its later save-complete events are ignored.
    Dim myOutputWriter = (From s In OutputWriters Where s.Value Is myForm).FirstOrDefault.Key

    If myOutputWriter IsNot Nothing Then
      myOutputWriter.Cancel()
      OutputWriters.Remove(myOutputWriter)
    End If

    GC.Collect()
  End Sub

  Private Sub myDAQResult_OpenDisplacementInSurfaceAnalysis(sender As Object, AkxDisp As akx_disp, Name As String)
    Dim SurfaceAnalysisApplication As String
    Dim TemporaryFile As String
    Dim Options As AKMSaveOptions
    Try
      ' If the analysis application cannot be located, a warning is shown and nothing is saved.
      SurfaceAnalysisApplication = frmMain.SurfaceAnalysisExeLocation()
    Catch ex As Exception
      MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    End Try

    ' The temporary file is named after Name, or after the window caption when Name is blank, and
    ' goes in the user's temp folder.
    If String.IsNullOrWhiteSpace(Name) Then
      Dim frm = CType(sender, frmMultiROIDIsplay)
      TemporaryFile = Path.GetTempPath() & frm.Text & ".akx_disp"
    Else
      TemporaryFile = Path.GetTempPath() & Name & ".akx_disp"
    End If

    Options = New AKMSaveOptions
    UserConfiguration.Singleton.ConfigureAKMSaveOptions(Options)
    AkxDisp.save(TemporaryFile, Options)

    Try

      ' The saved file is passed with the -t switch in quotes; it is deleted only if the launch
      ' fails, and otherwise stays for the launched application.
      Process.Start(SurfaceAnalysisApplication, "-t """ & TemporaryFile & """")
    Catch ex As Exception
      If File.Exists(TemporaryFile) Then
        File.Delete(TemporaryFile)
      End If
      MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Try
  End Sub

  ''' <summary>
  ''' Invoke runs the handler on this form's thread, also while the form is hidden. Nothing
  ''' happens when the form has no window handle.
  ''' </summary>
  Private Sub mOutputWriter_RoiOutputSaveComplete(sender As Object, e As OutputWriter.RoiOutputSaveCompleteEventArgs)
    ' The sender and event args are packed into an array to match the delegate's two parameters.
    If Me.IsHandleCreated Then
      Dim args(1) As Object
      args(0) = sender
      args(1) = e
      Me.Invoke(New EventHandler(AddressOf mOutputWriter_RoiOutputSaveComplete_Handler), args)
    End If
  End Sub

  ''' <summary>
  ''' Decrements the pending-file count of the form tied to this writer. Writers already removed by
  ''' a closing form are skipped.
  ''' </summary>
  Private Sub mOutputWriter_RoiOutputSaveComplete_Handler(sender As Object, e As OutputWriter.RoiOutputSaveCompleteEventArgs)
    Dim myOutputWriter = CType(sender, OutputWriter)
    If OutputWriters.ContainsKey(myOutputWriter) Then
      Dim frm = OutputWriters.Item(myOutputWriter)
      frm.FilesToSave -= 1
    End If
  End Sub

  ''' <summary>
  ''' Splits a region into two step-height planes inset 5% each side at 90% width and 30% height.
  ''' The upper plane is at 7.5% and the lower at 62.5% of the height, e.g. a 200x100 region at
  ''' (0,0) gives planes (10,7.5) and (10,62.5), each 180x30.
  ''' </summary>
  Private Sub PositionStepHeightPlanes(Rectangle As RectangleF)
    Dim UpperPlane As New RectangleF
    With UpperPlane
      .X = 0.05 * Rectangle.Size.Width + Rectangle.Location.X
      .Y = 0.075 * Rectangle.Size.Height + Rectangle.Location.Y
      .Width = 0.9 * Rectangle.Size.Width
      .Height = 0.3 * Rectangle.Size.Height
    End With
    Dim lowerplane = UpperPlane
    lowerplane.Y = 0.625 * Rectangle.Size.Height + Rectangle.Location.Y
    calUpperPlane.Location = UpperPlane.Location
    calUpperPlane.Size = UpperPlane.Size
    calLowerPlane.Location = lowerplane.Location
    calLowerPlane.Size = lowerplane.Size
  End Sub

#End Region

#Region "Classes"

  ''' <summary>
  ''' The single exception type LoadDfpZcalibration uses for every validation and loading failure.
  ''' </summary>
  Public Class CorruptDfpZcalibrationException
    Inherits Exception
    Public Sub New(Message As String)
      MyBase.New(Message)
    End Sub
  End Class

  ''' <summary>
  ''' Numeric input dialog for the calibration range, with a button that sets the value to the
  ''' dialog's maximum.
  ''' </summary>
  Public Class CalibrationRangeDialog
    Inherits NumericalInputDialog

    Private btnSetToMax As Button
    Private mToolTip As New ToolTip()

    Public Sub New()
      ' Moves the input and label up 16 px to make room for the button placed below the input.
      nudNumericalInput.Top -= 16
      lblLabel.Top -= 16
      Me.Text = "Calibration Range"
      btnSetToMax = New Button()
      btnSetToMax.Text = "Set To Max"
      btnSetToMax.Size = New Size(70, nudNumericalInput.Height)
      AddHandler btnSetToMax.Click, AddressOf btnSetToMax_Click
      btnSetToMax.Location = New Point(CInt(nudNumericalInput.Left - btnSetToMax.Width / 2 + 8), nudNumericalInput.Bottom + 10)
      Controls.Add(btnSetToMax)
      AddHandler nudNumericalInput.TextChanged, AddressOf nudNumericalInput_TextChanged
      nudNumericalInput.Minimum = 0.25D
      nudNumericalInput.DecimalPlaces = 2
    End Sub

    Private Sub btnSetToMax_Click(sender As Object, e As EventArgs)
      ' The text is written as well so TextChanged sees the maximum and the button stays disabled.
      nudNumericalInput.Value = nudNumericalInput.Maximum
      nudNumericalInput.Text = CStr(nudNumericalInput.Value)
      btnSetToMax.Enabled = False
    End Sub

    Private Sub nudNumericalInput_TextChanged(sender As Object, e As EventArgs)
      Dim Value As Single
      If Single.TryParse(nudNumericalInput.Text, Value) Then
        ' The button is disabled only when the typed value equals the maximum; unparseable text
        ' leaves it enabled.
        btnSetToMax.Enabled = Not (Value = Convert.ToSingle(nudNumericalInput.Maximum))
      Else
        btnSetToMax.Enabled = True
      End If
    End Sub

    ''' <summary>
    ''' Declared with Overloads rather than Overrides, so this runs only when called through a
    ''' CalibrationRangeDialog reference. It opens at the maximum and puts that maximum in the
    ''' tooltip.
    ''' </summary>
    Public Overloads Function ShowDialog() As DialogResult
      nudNumericalInput.Value = nudNumericalInput.Maximum
      mToolTip.SetToolTip(btnSetToMax, "Max DOF is " & CStr(nudNumericalInput.Maximum) & "mm, based on the current FOV.")
      Return MyBase.ShowDialog()
    End Function

    Protected Overrides Sub Dispose(Disposing As Boolean)
      ' Detaches the click handler added in the constructor before base disposal.
      RemoveHandler btnSetToMax.Click, AddressOf btnSetToMax_Click
      MyBase.Dispose(Disposing)
    End Sub
  End Class

#End Region

End Class
