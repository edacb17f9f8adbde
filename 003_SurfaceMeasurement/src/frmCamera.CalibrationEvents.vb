' Marshals analysis-engine and thermal-profiler events onto the form's UI thread and reacts to
' them there. Each engine event arrives in a small method that packs its argument into a
' one-element array and calls Me.Invoke with the matching EventMgr delegate, so the paired
' _Handler can safely touch controls. The fringe-height calibration handlers feed progress to
' myfrmTrackData; on completion, cancellation or error they re-enable the status strip and image
' viewer, reset the cursor and raise MeasurementCompleted. The state-change handler tracks
' AcquisitonStarted between RUNNING and IDLE and, for ISM equipment, chains a second acquisition.
' StartLiveView subscribes to engine events once and starts continuous grabbing into a shared
' image.
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.ImageProcessing
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Memory
Imports VelmeRel.Utility
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.PartTracking

Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

#Region "Main"

    Private Sub Engine_FH_CAL_CANCELED(ByVal e As EventNoData)
        ' Invoke takes the handler's arguments as an Object array, so its single slot carries the
        ' event data unchanged.
        Dim params(0) As Object
        params(0) = e
        Me.Invoke(New EventMgr.FH_CAL_CANCELED_delegate(AddressOf Engine_FH_CAL_CANCELED_Handler), params)
    End Sub
    Private Sub Engine_FH_CAL_CANCELED_Handler(ByVal e As EventNoData)
        Dim msg As String = "DAQ Fringe Height Calibration process cancelled."
        MessageBox.Show(Me, msg, "Surface Measurement", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        myfrmTrackData.Canceled()
        StatusStrip1.Enabled = True
        annvwrImageDisplay.Enabled = True
        Me.Cursor = Cursors.Default
        RaiseEvent MeasurementCompleted(Me)
    End Sub

    Private Sub Engine_FH_CAL_COMPLETE(ByVal e As EventFHCal)
        Dim params(0) As Object
        params(0) = e
        Me.Invoke(New EventMgr.FH_CAL_COMPLETE_delegate(AddressOf Engine_FH_CAL_COMPLETE_Handler), params)
    End Sub
    Private Sub Engine_FH_CAL_COMPLETE_Handler(ByVal e As EventFHCal)
        Dim exp As Integer
        ' Not every camera driver exposes ShutterSpeed; when it is absent, -1 is passed to the
        ' plot as the exposure instead.
        If DriverMgr.singleton.drv_camera.global_properties.exists("ShutterSpeed") Then
            exp = CInt(DriverMgr.singleton.drv_camera.global_properties("ShutterSpeed").val_obj)
        Else
            exp = -1
        End If
        Dim rectROI As New System.Drawing.Rectangle(myRegionOfInterest.Location.X, myRegionOfInterest.Location.Y, myRegionOfInterest.Size.Width, myRegionOfInterest.Size.Height)
        ' The plotted point is the calibrated height paired with the fitted curve's value there;
        ' for example, a fringe_height of 12 gives the point (12, curve.eval(12)).
        myfrmTrackData.ShowDataPlot(New System.Drawing.PointF(e.fringe_height, e.curve.eval(e.fringe_height)), myGrating, exp, rectROI)
        myfrmTrackData.Focus()
        myGlobalKeyboardHook.Enabled = False
        Dim msg As String
        msg = "Update the DAQ Fringe Height For the " & myGrating.LineFrequency.val & " lpi (S/N " & myGrating.SerialNumber & ") " & _
        "from " & myGrating.FringeHeight.val_as(units.length.mil) & " To " & e.fringe_height & " mils?"

        ' The prompt is owned by the track-data form so it appears over the plot. Only Yes changes
        ' the grating; No keeps the stored fringe height, but the UI is still restored below.
        If MessageBox.Show(myfrmTrackData, msg, "Change DAQ Fringe Height", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            ' The id is regenerated before the new fringe height is set. The updated grating is
            ' then written to the collection slot found by serial number, the config manager and
            ' the user configuration, and the collection is saved to persist the change.
            myGrating.regen_id()
            myGrating.FringeHeight = New Single_w_length(e.fringe_height, units.length.mil)
            GratingCollection.Singleton()(GratingCollection.Singleton().IndexWithSerialNumber(myGrating.SerialNumber)) = New Grating(myGrating)
            ConfigMgr.singleton.Grating = myGrating
            GratingCollection.Singleton().Save()
            UserConfiguration.Singleton().CurrentGrating = myGrating
            UpdateGratingStatusInfo()
        End If

        StatusStrip1.Enabled = True
        annvwrImageDisplay.Enabled = True
        Me.Cursor = Cursors.Default
        RaiseEvent MeasurementCompleted(Me)
    End Sub

    Private Sub Engine_FH_CAL_ERROR(ByVal e As EventFHCal)
        Dim params(0) As Object
        params(0) = e
        Me.Invoke(New EventMgr.FH_CAL_ERROR_delegate(AddressOf Engine_FH_CAL_ERROR_Handler), params)
    End Sub
    Private Sub Engine_FH_CAL_ERROR_Handler(ByVal e As EventFHCal)
        MessageBox.Show("Unable to determine a DAQ Fringe Height.", "Calibration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        StatusStrip1.Enabled = True
        annvwrImageDisplay.Enabled = True
        Me.Cursor = Cursors.Default
        RaiseEvent MeasurementCompleted(Me)
    End Sub

    Private Sub Engine_FH_CAL_STATUS(ByVal e As EventFHCal)
        Dim params(0) As Object
        params(0) = e
        Me.Invoke(New EventMgr.FH_CAL_STATUS_delegate(AddressOf Engine_FH_CAL_STATUS_Handler), params)
    End Sub
    Private Sub Engine_FH_CAL_STATUS_Handler(ByVal e As EventFHCal)
        ' Each status event adds one (test height, standard deviation) point to the plot, plus the
        ' frame bitmap labelled with its index out of the total and its height in mils.
        myfrmTrackData.AddPoint(New PointF(CSng(e.test_height), CSng(e.stddev)))
        myfrmTrackData.AddMeasurement(e.img_no, e.img_total, e.image.make_bitmap, New Single_w_length(CSng(e.test_height), units.length.mil))
    End Sub

    Private Sub Engine_FAILURE(ByVal e As EventFailure)
        Dim params(0) As Object
        params(0) = e
        Me.Invoke(New EventMgr.FAILURE_delegate(AddressOf Engine_FAILURE_Handler), params)
    End Sub
    Private Sub Engine_FAILURE_Handler(ByVal e As EventFailure)
        ' Error messages are suppressed while the engine's estop flag is set.
        If AnalysisEngine.singleton.estop = False Then
            MessageBox.Show(e.Msg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Controls stay disabled while the thermal profiler runs; PROFILER_STATE_CHANGED_Handler
        ' re-enables them once it stops.
        If Not ThermalProfiler.singleton.IsRunning Then
            StatusStrip1.Enabled = True
            annvwrImageDisplay.Enabled = True
            SaveFullFieldImageToolStripMenuItem.Enabled = True
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub Engine_ENGINE_STATE_CHANGED_Handler(ByVal e As EventEngineStateChanged)
        Select Case e.state
            Case AnalysisEngine.State_t.IDLE
                ' AcquisitonStarted is set only by the RUNNING case, so the UI is restored on the
                ' first IDLE after an acquisition and not on later idle notifications.
                If AcquisitonStarted = True Then
                    If ThermalProfiler.singleton.IsRunning = False Then
                        StatusStrip1.Enabled = True
                        annvwrImageDisplay.Enabled = True
                        SaveFullFieldImageToolStripMenuItem.Enabled = True
                        Me.Cursor = Cursors.Default
                    End If
                    AcquisitonStarted = False
                End If
                ' VB's And/Or evaluate both sides. In standard mode on ISM equipment, real or
                ' simulated, the vacuum is released whenever the engine goes idle.
                If mMode = ModeValue.Standard And (AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.ISM Or Globals.Singleton.SimulateISM) Then
                    If Globals.Singleton.Ism_Plc.Initialized Then Globals.Singleton.Ism_Plc.Vacuum(False, False)
                    If Globals.Singleton.IsmRemoteControlled Then
                        ' With a two-profile recipe, the first idle (index 0) moves the grating to
                        ' the second-measurement position, starts acquisition 1 and exits. The
                        ' next idle finds index 1, resets it to 0 and falls through to raise
                        ' IsmMeasurementsCompleted.
                        If MeasurementIndex = 0 And mRecipeTool.Recipe.ProfileAcq.Count = 2 Then
                            DriverMgr.singleton.drv_fringe_motion.abs_pos(Globals.Singleton.CurrentIsmSettings.Measurement2GratingPosition, New Single_w_length(400.0F, units.length.mil))
                            IsmAcquire(MeasurementIndex + 1)
                            Exit Sub
                        Else
                            MeasurementIndex = 0
                        End If
                    Else
                        ' Without remote control, the index is reset and IsmMeasurementsCompleted
                        ' is not raised.
                        MeasurementIndex = 0
                        Exit Sub
                    End If

                    RaiseEvent IsmMeasurementsCompleted(Me)

                End If
            Case AnalysisEngine.State_t.RUNNING
                AcquisitonStarted = True
        End Select
    End Sub
    Private Sub ThermalProfiler_STATE_CHANGED(ByVal e As EventProfilerStateChanged)
        ' Invoke is attempted only while the form is visible; state changes that arrive while it
        ' is hidden are ignored.
        If Me.Visible Then
            Dim params(0) As Object
            params(0) = e
            Me.Invoke(New EventMgr.PROFILER_STATE_CHANGED_delegate(AddressOf PROFILER_STATE_CHANGED_Handler), params)
        End If
    End Sub
    Private Sub PROFILER_STATE_CHANGED_Handler(ByVal e As EventProfilerStateChanged)
        ' All three controls simply mirror whether the profiler is running, so they are re-enabled
        ' whenever it stops.
        StatusStrip1.Enabled = Not ThermalProfiler.singleton.IsRunning
        annvwrImageDisplay.Enabled = Not ThermalProfiler.singleton.IsRunning
        SaveFullFieldImageToolStripMenuItem.Enabled = Not ThermalProfiler.singleton.IsRunning
    End Sub

#Region "Hardware idle loop"
    Private Sub StartLiveView()
        ' The Subscribed flag keeps repeated calls from subscribing twice, which would make every
        ' engine event handled twice.
        If Not (Subscribed) Then
            SubscribeToEngineEvents()
            Subscribed = True
        End If

        Dim camera As ICameraDriver = DriverMgr.singleton.drv_camera()

        ' A 16-bit grayscale image sized to the camera resolution is allocated. Its pixel memory,
        ' row stride and pixel format go to grabContinuous so frames are written directly into it,
        ' and both viewers show the same image object.
        Globals.Singleton.AtalasoftImage1 = New AtalaImage(camera.resolution.Width, camera.resolution.Height, PixelFormat.Pixel16bppGrayscale, Color.Transparent)
        camera.grabContinuous(PixelMemory.PixelDataFromPixelMemory(Globals.Singleton.AtalasoftImage1), Globals.Singleton.AtalasoftImage1.RowStride, CInt(Globals.Singleton.AtalasoftImage1.PixelFormat))
        annvwrImageDisplay.Image = Globals.Singleton.AtalasoftImage1
        Globals.Singleton.ROIViewer.Image = Globals.Singleton.AtalasoftImage1
    End Sub

#End Region

#End Region

End Class
