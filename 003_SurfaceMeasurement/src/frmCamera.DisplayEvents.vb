' Event handlers for the camera form. They tie its image viewer, status bar and menus to the
' part-tracking form, the zoom tool and the result windows. A middle-button drag pans the viewer.
' The drag shares mMouseDownLocation, which holds (-1, -1) when no drag is active, and
' mInitialScrollPosition across mouse down, move and up. Result windows are kept in two
' dictionaries: ResultWindow, keyed by Guid, and OutputWriters, keyed by writer. Closing a window
' removes it from both, and write completions arriving from the writers are moved onto the UI
' thread before they change a window's FilesToSave count.
Imports System.IO
Imports Atalasoft.Imaging
Imports VelmeRel
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports VelmeRel.dotAnnotateExtensions
Imports Atalasoft.Imaging.WinControls
Imports Velmerel.StudioControls

Partial Class frmCamera
    Inherits System.Windows.Forms.Form

#Region "Event Handlers"
    Private Sub myPartTrackingForm_SaveTrackedParts(sender As Object,
                                                    Results As System.Collections.Generic.List(Of PartTracking.ModelFinderSearchResult),
                                                    CurrentTabIndex As Integer)
        ' The dialog is prefilled from the user configuration. The new folder and template are
        ' written back only when the dialog returns OK, so Cancel keeps the earlier values.
        Dim DialogBox As New SaveTrackedPartsDialog

        DialogBox.DestinationFolder = UserConfiguration.Singleton.LastSaveTrackedPartsDestinationFolder
        DialogBox.FilenameTemplate = UserConfiguration.Singleton.LastSaveTrackedPartsFilenameTemplate
        DialogBox.Results = Results
        DialogBox.ActiveResultsIndex = CurrentTabIndex

        If DialogBox.ShowDialog() = Windows.Forms.DialogResult.OK Then
            UserConfiguration.Singleton.LastSaveTrackedPartsDestinationFolder = DialogBox.DestinationFolder
            UserConfiguration.Singleton.LastSaveTrackedPartsFilenameTemplate = DialogBox.FilenameTemplate
        End If
    End Sub

    Private Sub myPartTrackingForm_SyntheticModelShapeChanged(sender As Object, Shape As PartTracking.PartTracker.ShapeValue)
        ' The outline is redrawn only if the annotation exists and is currently on the ROI search
        ' area layer, and it is sized from the first model.
        If annModelOutline IsNot Nothing Then
            If ROISearchAreaLayer.Items.Contains(annModelOutline) Then
                ShowModelOutline(Shape, myPartTrackingForm.PartTracker.ModelSize(0))
            End If
        End If
    End Sub

    Private Sub tsmiPartTracking_DropDownOpening(sender As Object, e As EventArgs)
        ' The menu text follows the number of models and the type of the first one. With no models
        ' it changes only in Track mode, and with more than one model the text is left as it was.
        Select Case myPartTrackingForm.PartTracker.ModelCount
            Case 0
                If myPartTrackingForm.Mode = PartTracking.frmPartTracker.ModeValue.Track Then
                    tsmiAssignModel.Text = "Assign Image Model..."
                End If
            Case 1
                Select Case myPartTrackingForm.PartTracker.ModelType(0)
                    ' Circle and Ellipse both map to the ellipse caption, and Polygon and Keystone
                    ' both map to the rectangle caption.
                    Case PartTracking.PartTracker.ModelTypeValue.Circle,
                        PartTracking.PartTracker.ModelTypeValue.Ellipse
                        tsmiAssignModel.Text = "Assign Ellipse Model..."
                    Case PartTracking.PartTracker.ModelTypeValue.Polygon,
                        PartTracking.PartTracker.ModelTypeValue.Keystone
                        tsmiAssignModel.Text = "Assign Rectangle Model..."
                    Case PartTracking.PartTracker.ModelTypeValue.Image
                        tsmiAssignModel.Text = "Assign Image Model..."
                End Select
        End Select
    End Sub

    Private Sub myPartTrackingForm_SearchAreaChanged(sender As Object, Bounds As NormalizedRectangleWithShape)
        If myPartTrackingForm.PartTrackingEnabled = True Then

            ' The first search area is read from the tracker and converted from normalized to
            ' pixel coordinates using the camera resolution.
            Dim SearchArea As Rectangle = myPartTrackingForm.PartTracker.SearchAreaBounds(0).AbsoluteRectangle(myCameraResolution)

            myRegionOfInterest.Size = New SizeF(1, 1)
            myRegionOfInterest.Location = SearchArea.Location
            myRegionOfInterest.Size = SearchArea.Size

            ' CInt rounds to the nearest integer, with ties going to even. For example, location
            ' (12.6, 40.2) with size 300 x 200 displays as "Location: 13, 40  Size: 300 x 200".
            tsslROI.Text = "Location: " & CInt(myRegionOfInterest.Location.X).ToString() & ", " &
            CInt(myRegionOfInterest.Location.Y).ToString() & "  Size: " &
            CInt(myRegionOfInterest.Size.Width).ToString() & " x " &
            CInt(myRegionOfInterest.Size.Height).ToString()

        End If
    End Sub
#End Region

#Region "Methods"
    Private Sub annvwrImageDisplay_MouseDown(sender As Object, e As MouseEventArgs) _
        Handles annvwrImageDisplay.MouseDown
        ' Any mouse button first gives the form focus.
        If Not Me.Focused Then
            Me.Focus()
        End If

        If e.Button = MouseButtons.Middle Then
            Dim hscroll As Boolean = annvwrImageDisplay.HorizontalScrollbarVisible
            Dim vscroll As Boolean = annvwrImageDisplay.VerticalScrollbarVisible

            ' Panning starts only if at least one scrollbar is visible, because otherwise there is
            ' nothing to scroll.
            If ((Not hscroll) And (Not vscroll)) Then
                Return
                'no scrollbars are in play so nothing to do here
            End If

            annvwrImageDisplay.Cursor = Cursors.Hand

            ' Storing the press point marks a drag as active. The scroll position at the press is
            ' the base that every later move offsets from.
            mMouseDownLocation = New Point(e.X, e.Y)
            mInitialScrollPosition = annvwrImageDisplay.ScrollPosition

        End If
    End Sub

    Private Sub wvrDisplay_MouseUp(sender As Object, e As MouseEventArgs) _
        Handles annvwrImageDisplay.MouseUp
        If e.Button = MouseButtons.Middle Then
            annvwrImageDisplay.Cursor = Cursors.Default
            ' Resetting to (-1, -1) ends the drag, so MouseMove stops scrolling.
            mMouseDownLocation = New Point(-1, -1)
        End If
    End Sub

    Private Sub annvwrImageDisplay_MouseMove(sender As Object, e As MouseEventArgs) _
        Handles annvwrImageDisplay.MouseMove
        ' A drag is treated as active only while both stored coordinates are above -1.
        If mMouseDownLocation.X > -1 And mMouseDownLocation.Y > -1 Then
            ' The new position is the start position plus the mouse movement. For example, a start
            ' of (-100, -50), a press at (200, 200) and the mouse now at (230, 180) give (-70,
            ' -70).
            Dim newPos As Point = New Point(mInitialScrollPosition.X + (e.X - mMouseDownLocation.X),
                                            mInitialScrollPosition.Y + (e.Y - mMouseDownLocation.Y))

            ' Each coordinate is clamped so it never goes above 0. A start of (-20, 0) moved by
            ' +50 would give 30, which becomes 0.
            If newPos.X > 0 Then newPos.X = 0
            If newPos.Y > 0 Then newPos.Y = 0

            annvwrImageDisplay.ScrollPosition = newPos

            annvwrImageDisplay.Cursor = Cursors.Hand
        End If
    End Sub

    Private Sub annvwrImageDisplay_ZoomChanged(sender As Object, e As EventArgs) _
        Handles annvwrImageDisplay.ZoomChanged
        ' The zoom factor is shown as a whole percentage, so 1.5 displays as "Zoom: 150%".
        tsslZoom.Text = "Zoom: " & CInt(annvwrImageDisplay.Zoom * 100).ToString() & "%"
    End Sub

    Private Sub mAnnotationController_SelectionChanged(sender As Object, e As EventArgs)
        ' While the recipe tool is visible this handler leaves the status bar untouched.
        If mRecipeTool.Visible = False Then
            Dim num As Integer = mAnnotationController.SelectedAnnotations.Count
            ' Exactly one selected annotation shows its geometry. No selection or several
            ' selections show "n/a".
            If num = 1 Then
                Dim layout As Atalasoft.Annotate.UI.AnnotationUI
                layout = mAnnotationController.SelectedAnnotations(0)

                tsslROI.Enabled = True
                tsslROI.Text = "Location: " & CInt(layout.Location.X).ToString() & ", " &
                   CInt(layout.Location.Y).ToString() & "  Size: " &
                   CInt(layout.Size.Width).ToString() & " x " &
                   CInt(layout.Size.Height).ToString()
                ' The angle is added only for rotated annotations.
                If layout.Rotation <> 0.0 Then
                    tsslROI.Text = tsslROI.Text & ", Angle: " & layout.Rotation.ToString()
                End If

                ' The PAT shown comes from AccuracyCheckRoiPAT, not from the selected annotation,
                ' and F1 formats it with one decimal, so 12.34 displays as "PAT: 12.3".
                Dim pat As Single = AccuracyCheckRoiPAT

                tsslPhaseAmplitudeThreshold.Enabled = True
                tsslPhaseAmplitudeThreshold.Text = "PAT: " & pat.ToString("F1")
            Else
                tsslROI.Enabled = False
                tsslROI.Text = "Layout: n/a"

                tsslPhaseAmplitudeThreshold.Enabled = False
                tsslPhaseAmplitudeThreshold.Text = "PAT: n/a"
                tsslPhaseAmplitudeThreshold.Tag = Nothing
            End If
        End If
    End Sub

    Private Sub tssbGrating_DropDownOpening(sender As Object, e As EventArgs) Handles tssbGrating.DropDownOpening
        ' AndAlso keeps PartTrackingEnabled from being read when the tracking form is Nothing.
        Dim trackingEnabled As Boolean = myPartTrackingForm IsNot Nothing AndAlso
                                         myPartTrackingForm.PartTrackingEnabled
        Dim simulationMode As Boolean = False
        If Velmerel.Engine.AnalysisEngine.singleton.Equipment = Velmerel.Engine.AnalysisEngine.Equipment_t.simulation_mode Then
            simulationMode = True
        End If

        ' Fringe-height calibration needs an administrator, real equipment and tracking switched
        ' off. Fringe-value calibration is also allowed in simulation mode.
        CalibrateDAQFringeHeightToolStripMenuItem.Enabled = AdministratorUser And Not simulationMode And Not trackingEnabled
        CalibrateFringeValueToolStripMenuItem.Enabled = AdministratorUser And Not trackingEnabled
    End Sub

    Private Sub myZoomTool_MenuOpening(sender As Object)
        If mRecipeExtentsZoomTarget IsNot Nothing Then
            ' there's no point in enabling the Region Extents zoom target if there are no layout items
            mRecipeExtentsZoomTarget.Enabled = (mRecipeTool.AnnotationRegions().Count <> 0)
        End If
    End Sub


    Private Sub myZoomTool_WindowReset(sender As Object)
        ' The client area is set to the image size plus the status strip height, so the image and
        ' the status bar both fit.
        Me.ClientSize = New System.Drawing.Size(annvwrImageDisplay.Image.Width,
                                                annvwrImageDisplay.Image.Height + Me.StatusStrip1.Height)
        ' Let the world know this form has moved so other forms may want to move to keep things
        ' orderly...
        RaiseEvent CenterMe(Me)
    End Sub

    Private Sub myZoomTool_ZoomToTarget(sender As Object, TargetName As String)
        ' Target names must match exactly, and any other name is ignored. "Search Area" uses the
        ' tracker's first search area converted to pixels.
        Select Case TargetName
            Case "Search Area"
                Dim SearchArea As Rectangle = myPartTrackingForm.PartTracker.SearchArea(0).Bounds.AbsoluteRectangle(myCameraResolution)

                myZoomTool.ZoomToRectangle(SearchArea)
            Case "Region Extents"
                myZoomTool.ZoomToRectangle(mRecipeTool.AnnotationRegions.Extents)
        End Select
    End Sub

    Private Sub myZoomTool_SizeWindowToTarget(sender As Object, TargetName As String)
        ' Only the search area can be used as a target for sizing the window.
        Select Case TargetName
            Case "Search Area"
                Dim SearchArea As Rectangle = myPartTrackingForm.PartTracker.SearchArea(0).Bounds.AbsoluteRectangle(myCameraResolution)

                myZoomTool.SizeWindowToRectangle(SearchArea)
        End Select
    End Sub

    Private Sub myDAQResult_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' The sender must be a result window. Its recipe data is unloaded, and the three handlers
        ' are detached so the closed form no longer calls back into this form.
        Dim result As frmMultiROIDIsplay = sender
        result.Recipe.UnloadData(False)
        RemoveHandler result.FormClosing, AddressOf myDAQResult_FormClosing
        RemoveHandler result.OpenPhaseInSurfaceAnalysis, AddressOf myDAQResult_OpenPhaseInSurfaceAnalysis
        RemoveHandler result.OpenDisplacementInSurfaceAnalysis, AddressOf myDAQResult_OpenDisplacementInSurfaceAnalysis

        ' When no entry matches, FirstOrDefault returns a default pair whose Key is Guid.Empty,
        ' which is what the check below tests for.
        Dim resultGuid As Guid = (From item In ResultWindow
                                  Where item.Value Is result).FirstOrDefault.Key
        If resultGuid.Equals(Guid.Empty) = False Then
            ResultWindow.Remove(resultGuid)
        End If

        ' An unmatched writer lookup gives a Key of Nothing. A matched writer is cancelled before
        ' it is removed, so it stops its pending saves.
        Dim writer As OutputWriter = (From item In OutputWriters
                                      Where item.Value Is result).FirstOrDefault.Key
        If writer IsNot Nothing Then
            writer.Cancel()
            OutputWriters.Remove(writer)
        End If

        ' A collection is forced once the window's data and references have been released.
        GC.Collect()
    End Sub

    Private Sub myDAQResult_OpenPhaseInSurfaceAnalysis(sender As Object, AkxPhase As akx_phase, Name As String)
        Dim ExeLocation As String

        ' If the analysis program cannot be located, a warning is shown and nothing is written to
        ' disk.
        Try
            ExeLocation = frmMain.SurfaceAnalysisExeLocation()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        Dim fileToDelete As String

        ' The temporary file is named after Name, or after the result window's caption when Name
        ' is blank, and it is placed in the system temp folder.
        If String.IsNullOrWhiteSpace(Name) Then
            Dim resultForm As frmMultiROIDIsplay = sender
            fileToDelete = Path.GetTempPath & (resultForm.Text & ".akx_phase")
        Else
            fileToDelete = Path.GetTempPath & (Name & ".akx_phase")
        End If
        AkxPhase.save(fileToDelete, New AKMSaveOptions() With {.SaveAmplitude = AKMSaveOptions.AmplitudeSaveOptions.RelativeAmplitude})

        Try
            ' The path is wrapped in quotes after "-t" so that paths containing spaces stay one
            ' argument. If the launch succeeds, the file is left for the external program to read.
            Process.Start(ExeLocation, "-t " & Chr(34) & fileToDelete & Chr(34))
        Catch ex As Exception
            ' If the launch fails, the temporary file is deleted before the warning is shown.
            If File.Exists(fileToDelete) Then
                File.Delete(fileToDelete)
            End If
            MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' This follows the same steps as the phase export, but writes displacement data with the
    ''' ".akx_disp" extension.
    ''' </summary>
    Private Sub myDAQResult_OpenDisplacementInSurfaceAnalysis(sender As Object, AkxDisp As akx_disp, Name As String)
        Dim ExeLocation As String

        Try
            ExeLocation = frmMain.SurfaceAnalysisExeLocation()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        Dim fileToDelete As String

        If String.IsNullOrWhiteSpace(Name) Then
            Dim resultForm As frmMultiROIDIsplay = sender
            fileToDelete = Path.GetTempPath & (resultForm.Text & ".akx_disp")
        Else
            fileToDelete = Path.GetTempPath & (Name & ".akx_disp")
        End If
        AkxDisp.save(fileToDelete, New AKMSaveOptions() With {.SaveAmplitude = AKMSaveOptions.AmplitudeSaveOptions.RelativeAmplitude})

        Try
            Process.Start(ExeLocation, "-t " & Chr(34) & fileToDelete & Chr(34))
        Catch ex As Exception
            If File.Exists(fileToDelete) Then
                File.Delete(fileToDelete)
            End If
            MessageBox.Show(ex.Message, "Surface Measurement Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    Private Sub mOutputWriter_RoiOutputSaveComplete(sender As Object, e As OutputWriter.RoiOutputSaveCompleteEventArgs)
        If Me.IsHandleCreated Then
            ' Invoke runs the count update on this form's UI thread, also while the form is hidden;
            ' completions that arrive when the form has no window handle are dropped.
            Me.Invoke(Sub() mOutputWriter_RoiOutputSaveComplete_Handler(sender, e))
        End If
    End Sub

    Private Sub mOutputWriter_RoiOutputSaveComplete_Handler(sender As Object, e As OutputWriter.RoiOutputSaveCompleteEventArgs)
        ' The sender must be an OutputWriter. Completions from writers already removed, for
        ' example because their window was closed, are ignored.
        Dim writer As OutputWriter = sender
        If OutputWriters.ContainsKey(writer) Then
            Dim window As frmMultiROIDIsplay = OutputWriters(writer)
            ' Each finished save lowers the window's count of files still waiting to be written.
            window.FilesToSave -= 1
        End If
    End Sub
#End Region


End Class
